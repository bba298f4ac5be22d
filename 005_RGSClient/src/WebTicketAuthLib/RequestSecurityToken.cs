/*
 * Builds and reads the WS-Trust messages used to get a token from the web ticket service.
 * RequestSecurityToken writes the issue request in the Trust 1.3 or February 2005 namespace,
 * omitting each element whose value is null. It sends client entropy as a nonce together with a
 * matching KeySize. RequestSecurityTokenResponse.CreateFrom parses the reply with the same
 * namespace choice into a GenericXmlSecurityToken carrying the issued XML, lifetime, references
 * and proof key. For a computed key, PSha1 derives the proof from the client entropy the request
 * sent, so the caller must keep those bytes between the two calls.
 */
namespace RGSClient.WebTicketAuthLib
{
    using System;
    using System.IdentityModel.Tokens;
    using System.Security.Cryptography;
    using System.ServiceModel;
    using System.ServiceModel.Channels;
    using System.ServiceModel.Security;
    using System.ServiceModel.Security.Tokens;
    using System.Xml;

    /// <summary>
    /// Body of a WS-Trust issue request (RST) for the web ticket service.
    /// </summary>
    public class RequestSecurityToken : BodyWriter
    {
        internal const string Trust13 = "http://docs.oasis-open.org/ws-sx/ws-trust/200512";
        internal const string TrustFeb2005 = "http://schemas.xmlsoap.org/ws/2005/02/trust";
        private readonly string context, tokenType, requestType, keyType, computedKeyAlgorithm;
        private readonly BinarySecretSecurityToken entropy;
        private readonly EndpointAddress appliesTo;
        /// <summary>
        /// Selects the namespace for every element. CreateFrom must get the same choice, or none of
        /// its paths match.
        /// </summary>
        private readonly bool trust13;

        /// <summary>
        /// base(true) marks the body as buffered, so it can be written more than once.
        /// </summary>
        public RequestSecurityToken(string context, string tokenType, string requestType, string keyType,
            string computedKeyAlgorithm, BinarySecretSecurityToken entropy, EndpointAddress appliesTo, bool trust13)
            : base(true)
        {
            this.context = context;
            this.tokenType = tokenType;
            this.requestType = requestType;
            this.keyType = keyType;
            this.computedKeyAlgorithm = computedKeyAlgorithm;
            this.entropy = entropy;
            this.appliesTo = appliesTo;
            this.trust13 = trust13;
        }

        protected override void OnWriteBodyContents(XmlDictionaryWriter writer)
        {
            string ns = trust13 ? Trust13 : TrustFeb2005;
            writer.WriteStartElement("t", "RequestSecurityToken", ns);
            if (context != null) writer.WriteAttributeString("Context", context);
            WriteElement(writer, "TokenType", tokenType, ns);
            WriteElement(writer, "RequestType", requestType, ns);
            if (appliesTo != null)
            {
                // AppliesTo always uses the WS-Policy namespace and a WS-Addressing 1.0 endpoint
                // reference, whichever trust version is chosen.
                writer.WriteStartElement("wsp", "AppliesTo", "http://schemas.xmlsoap.org/ws/2004/09/policy");
                appliesTo.WriteTo(AddressingVersion.WSAddressing10, writer);
                writer.WriteEndElement();
            }
            if (entropy != null)
            {
                byte[] key = entropy.GetKeyBytes();
                writer.WriteStartElement("t", "Entropy", ns);
                writer.WriteStartElement("t", "BinarySecret", ns);
                // The Type attribute is the trust namespace followed by /Nonce.
                writer.WriteAttributeString("Type", ns + "/Nonce");
                writer.WriteBase64(key, 0, key.Length);
                writer.WriteEndElement();
                writer.WriteEndElement();
                // KeySize is in bits: 32 bytes of entropy give 256.
                WriteElement(writer, "KeySize", (key.Length * 8).ToString(), ns);
            }
            WriteElement(writer, "KeyType", keyType, ns);
            WriteElement(writer, "ComputedKeyAlgorithm", computedKeyAlgorithm, ns);
            writer.WriteEndElement();
        }

        private static void WriteElement(XmlDictionaryWriter writer, string name, string value, string ns)
        {
            // A null value omits the whole element, so a null keyType writes no KeyType.
            if (value != null) writer.WriteElementString("t", name, ns, value);
        }
    }

    /// <summary>
    /// The issue reply (RSTR): the issued token with its lifetime, references and proof key.
    /// </summary>
    public class RequestSecurityTokenResponse
    {
        private const string Wsu = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd";

        public SecurityToken RequestedSecurityToken { get; private set; }

        /// <summary>
        /// Reads the first RSTR of the reply. A computed key is derived with P_SHA1 from the client
        /// entropy and the server entropy; a reply without a proof token gives a bearer token.
        /// </summary>
        public static RequestSecurityTokenResponse CreateFrom(XmlReader reader, byte[] entropy, bool trust13)
        {
            // PreserveWhitespace keeps the issued token element's whitespace exactly as received.
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.Load(reader);
            var nsm = new XmlNamespaceManager(doc.NameTable);
            nsm.AddNamespace("t", trust13 ? RequestSecurityToken.Trust13 : RequestSecurityToken.TrustFeb2005);
            nsm.AddNamespace("u", Wsu);
            // descendant-or-self finds the RSTR whether the reader sits on it or on a wrapping
            // element. The first RSTR in document order is used.
            XmlNode rstr = doc.SelectSingleNode("descendant-or-self::t:RequestSecurityTokenResponse", nsm);
            var tokenXml = rstr?.SelectSingleNode("t:RequestedSecurityToken/*", nsm) as XmlElement;
            if (tokenXml == null) throw new XmlException("The reply holds no requested security token.");

            // A missing Created defaults to now, and a missing Expires defaults to the same
            // instant.
            DateTime created = DateTime.UtcNow, expires = created;
            XmlNode node = rstr.SelectSingleNode("t:Lifetime/u:Created", nsm);
            if (node != null) created = XmlConvert.ToDateTime(node.InnerText, XmlDateTimeSerializationMode.Utc);
            node = rstr.SelectSingleNode("t:Lifetime/u:Expires", nsm);
            if (node != null) expires = XmlConvert.ToDateTime(node.InnerText, XmlDateTimeSerializationMode.Utc);

            SecurityToken proof = null;
            // A BinarySecret proof token is used directly as the key.
            string secret = rstr.SelectSingleNode("t:RequestedProofToken/t:BinarySecret", nsm)?.InnerText;
            if (secret != null)
            {
                proof = new BinarySecretSecurityToken(Convert.FromBase64String(secret));
            }
            else if (rstr.SelectSingleNode("t:RequestedProofToken/t:ComputedKey", nsm) != null)
            {
                // A computed key combines the server's Entropy secret with the client entropy
                // passed in.
                byte[] serverEntropy = Convert.FromBase64String(rstr.SelectSingleNode("t:Entropy/t:BinarySecret", nsm).InnerText);
                string keySize = rstr.SelectSingleNode("t:KeySize", nsm)?.InnerText;
                // The length comes from KeySize in bits, or else from the client entropy. KeySize
                // 256 gives 32 bytes, and so do 32 bytes of entropy when there is no KeySize.
                int bits = keySize != null ? int.Parse(keySize) : entropy.Length * 8;
                // Client entropy is the HMAC secret, and server entropy is the seed.
                proof = new BinarySecretSecurityToken(PSha1(entropy, serverEntropy, bits / 8));
            }

            // proof stays null when the reply has neither proof form. Attached and unattached
            // references are read when present and are null otherwise.
            var token = new GenericXmlSecurityToken(tokenXml, proof, created, expires,
                ReadReference(rstr.SelectSingleNode("t:RequestedAttachedReference/*", nsm)),
                ReadReference(rstr.SelectSingleNode("t:RequestedUnattachedReference/*", nsm)), null);
            return new RequestSecurityTokenResponse { RequestedSecurityToken = token };
        }

        private static SecurityKeyIdentifierClause ReadReference(XmlNode node)
        {
            if (node == null) return null;
            using (var reader = new XmlNodeReader(node))
            {
                reader.MoveToContent();
                // The clause is parsed by the default WS-Security token serializer.
                return WSSecurityTokenSerializer.DefaultInstance.ReadKeyIdentifierClause(reader);
            }
        }

        /// <summary>P_SHA1(secret, seed) of the TLS specification, as WS-Trust uses it for computed keys.</summary>
        internal static byte[] PSha1(byte[] secret, byte[] seed, int length)
        {
            var key = new byte[length];
            using (var hmac = new HMACSHA1(secret))
            {
                byte[] a = seed;
                // A(0) is the seed, and each round sets A(i) to HMAC(A(i-1)) and emits HMAC(A(i)
                // followed by the seed). SHA-1 blocks are 20 bytes, so a 32-byte key takes two
                // rounds: 20 bytes, then 12 from the second block.
                for (int done = 0; done < length;)
                {
                    a = hmac.ComputeHash(a);
                    var input = new byte[a.Length + seed.Length];
                    Buffer.BlockCopy(a, 0, input, 0, a.Length);
                    Buffer.BlockCopy(seed, 0, input, a.Length, seed.Length);
                    byte[] block = hmac.ComputeHash(input);
                    // The last block is cut to the bytes still needed.
                    int n = Math.Min(block.Length, length - done);
                    Buffer.BlockCopy(block, 0, key, done, n);
                    done += n;
                }
            }
            return key;
        }
    }
}
