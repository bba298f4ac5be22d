/*
 * Tests WebTicketAuthProvider's ticket state, the WS-Trust request and response types it uses, and
 * how it fails when the ticket service cannot be reached. Unreachable services are addresses from
 * ClosedUrl, which point at a loopback port left with no listener. Tickets are built by parsing a
 * hand-written WS-Trust response and are put into a provider by reflection, so the renewal check
 * runs without any service. AgentProbeClient gives ServiceClient a minimal WCF client type to
 * create.
 */
using System;
using System.IdentityModel.Tokens;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Security.Tokens;
using System.Text;
using System.Threading;
using System.Xml;
using RGSClient.WebTicketAuthLib;
using Xunit;

namespace PartsTests.RGSClient
{
    /// <summary>
    /// A one-operation WCF contract used as ServiceClient's contract type; none of these tests
    /// calls Ping.
    /// </summary>
    [ServiceContract]
    public interface IAgentProbe { [OperationContract] void Ping(); }

    public class AgentProbeClient : ClientBase<IAgentProbe>
    {
        public AgentProbeClient(Binding binding, EndpointAddress address) : base(binding, address) { }
    }

    public class WebTicketAuthProviderTests
    {
        private const string Trust = "http://docs.oasis-open.org/ws-sx/ws-trust/200512";

        /// <summary>
        /// Port 0 asks the system for a free port, and stopping the listener at once leaves nothing
        /// listening there, so connections to the returned address are refused.
        /// </summary>
        internal static string ClosedUrl(string path)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return $"https://127.0.0.1:{port}{path}";
        }

        /// <summary>
        /// Builds a response whose lifetime starts five minutes back and ends validFor from now.
        /// Its 256-bit proof key is computed with P_SHA1 from the client entropy passed in and the
        /// server entropy in BinarySecret. CreateFrom parses the response, and the requested token
        /// is returned.
        /// </summary>
        private static SecurityToken Ticket(TimeSpan validFor, byte[] entropy)
        {
            string xml = $@"<t:RequestSecurityTokenResponseCollection xmlns:t='{Trust}' xmlns:u='http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd'>
  <t:RequestSecurityTokenResponse>
    <t:Lifetime><u:Created>{XmlConvert.ToString(DateTime.UtcNow.AddMinutes(-5), XmlDateTimeSerializationMode.Utc)}</u:Created>
      <u:Expires>{XmlConvert.ToString(DateTime.UtcNow + validFor, XmlDateTimeSerializationMode.Utc)}</u:Expires></t:Lifetime>
    <t:RequestedSecurityToken><Assertion xmlns='urn:oasis:names:tc:SAML:1.0:assertion' AssertionID='a1'>ticket</Assertion></t:RequestedSecurityToken>
    <t:RequestedProofToken><t:ComputedKey>{Trust}/CK/PSHA1</t:ComputedKey></t:RequestedProofToken>
    <t:Entropy><t:BinarySecret>{Convert.ToBase64String(new byte[32])}</t:BinarySecret></t:Entropy>
    <t:KeySize>256</t:KeySize>
  </t:RequestSecurityTokenResponse>
</t:RequestSecurityTokenResponseCollection>";
            return RequestSecurityTokenResponse.CreateFrom(XmlReader.Create(new StringReader(xml)), entropy, true).RequestedSecurityToken;
        }

        /// <summary>
        /// Writes the provider's private webTicket field; if that field is renamed, GetField
        /// returns null and every test that uses this throws NullReferenceException.
        /// </summary>
        private static void SetTicket(WebTicketAuthProvider provider, SecurityToken ticket) =>
            typeof(WebTicketAuthProvider).GetField("webTicket", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(provider, ticket);

        [Fact]
        public void NewProviderNeedsTicket()
        {
            // Both constructors, with and without a credential, start with no ticket.
            Assert.True(new WebTicketAuthProvider(ClosedUrl("/WebTicket/WebTicketService.svc")).NeedNewWebTicket());
            Assert.True(new WebTicketAuthProvider(ClosedUrl("/WebTicket/WebTicketService.svc"), new NetworkCredential("u", "p", "d")).NeedNewWebTicket());
        }

        [Fact]
        public void TicketValidForLessThanAMinuteNeedsRenewal()
        {
            var provider = new WebTicketAuthProvider(ClosedUrl("/WebTicket/WebTicketService.svc"));
            // A ticket with 30 seconds left must count as needing renewal, and one with an hour
            // left must not.
            SetTicket(provider, Ticket(TimeSpan.FromSeconds(30), new byte[32]));
            Assert.True(provider.NeedNewWebTicket());
            SetTicket(provider, Ticket(TimeSpan.FromHours(1), new byte[32]));
            Assert.False(provider.NeedNewWebTicket());
            string opaque = provider.GetWebTicketStr();
            Assert.StartsWith("opaque=", opaque);
            // Substring(7) drops the 7 characters of "opaque="; the rest is the base64 of the
            // assertion XML.
            string xml = Encoding.ASCII.GetString(Convert.FromBase64String(opaque.Substring(7)));
            Assert.StartsWith("<Assertion", xml.Trim());
        }

        [Fact]
        public void ResponseGivesTokenLifetimeAndComputedProofKey()
        {
            var entropy = new byte[32];
            entropy[0] = 7;
            var token = (GenericXmlSecurityToken)Ticket(TimeSpan.FromHours(1), entropy);
            Assert.Equal("Assertion", token.TokenXml.LocalName);
            // The 59 to 61 minute window allows for the time between building the ticket and
            // checking it.
            Assert.InRange(token.ValidTo, DateTime.UtcNow.AddMinutes(59), DateTime.UtcNow.AddMinutes(61));
            byte[] key = ((BinarySecretSecurityToken)token.ProofToken).GetKeyBytes();
            // KeySize 256 bits gives 32 bytes of key.
            Assert.Equal(32, key.Length);
            // The key must be derived rather than copied from the client entropy, and different
            // client entropy must give a different key.
            Assert.NotEqual(entropy, key);
            Assert.NotEqual(key, ((BinarySecretSecurityToken)((GenericXmlSecurityToken)Ticket(TimeSpan.FromHours(1), new byte[32])).ProofToken).GetKeyBytes());
        }

        [Fact]
        public void IssueRequestCarriesContextTypesEntropyAndAppliesTo()
        {
            // WCF fills a new BinarySecretSecurityToken with a random 256-bit key, and the request
            // must carry it as base64 in Entropy/BinarySecret.
            var entropy = new BinarySecretSecurityToken(256);
            var rst = new RequestSecurityToken("ctx-1", "urn:token", "urn:issue", Trust + "/SymmetricKey", null, entropy,
                new EndpointAddress("https://pool.test/WebTicket/WebTicketService.svc"), true);
            var message = Message.CreateMessage(MessageVersion.Soap11, Trust + "/RST/Issue", rst);
            var doc = new XmlDocument();
            // GetReaderAtBodyContents gives the serialized request, so its elements can be checked
            // with XPath under the t prefix.
            doc.Load(message.GetReaderAtBodyContents());
            var nsm = new XmlNamespaceManager(doc.NameTable);
            nsm.AddNamespace("t", Trust);
            var root = doc.DocumentElement;
            Assert.Equal("RequestSecurityToken", root.LocalName);
            Assert.Equal("ctx-1", root.GetAttribute("Context"));
            Assert.Equal("urn:token", root.SelectSingleNode("t:TokenType", nsm).InnerText);
            Assert.Equal("urn:issue", root.SelectSingleNode("t:RequestType", nsm).InnerText);
            Assert.Equal(Convert.ToBase64String(entropy.GetKeyBytes()), root.SelectSingleNode("t:Entropy/t:BinarySecret", nsm).InnerText);
            Assert.Contains("https://pool.test/WebTicket/WebTicketService.svc", root.InnerXml);
            Assert.Null(root.SelectSingleNode("t:ComputedKeyAlgorithm", nsm));
        }

        [Fact]
        public void UnreachableTicketServiceGivesWebTicketExceptionAndRaisesFailed()
        {
            var provider = new WebTicketAuthProvider(ClosedUrl("/WebTicket/WebTicketService.svc"), new NetworkCredential("user", "secret", "contoso"));
            var failed = new ManualResetEventSlim();
            Exception reported = null;
            var alsoFailed = new ManualResetEventSlim();
            // Two handlers are attached, so the test checks that every subscriber hears of the
            // failure, not just the first.
            provider.OnGetWebTicketFailed += ex => { reported = ex; failed.Set(); };
            provider.OnGetWebTicketFailed += ex => alsoFailed.Set();
            Assert.Throws<WebTicketException>(() => provider.GetWebTicketStr());
            // The waits let the test pass whether the event is raised before the throw or later on
            // another thread.
            Assert.True(failed.Wait(TimeSpan.FromSeconds(10)));
            Assert.True(alsoFailed.Wait(TimeSpan.FromSeconds(10)));
            Assert.NotNull(reported);
            // A failed fetch leaves the provider still needing a ticket.
            Assert.True(provider.NeedNewWebTicket());
        }

        [Fact]
        public void ServiceClientWithoutReachableTicketServiceGivesWebTicketException()
        {
            // With no credential, GetWcfClient must surface the provider's WebTicketException
            // rather than return a client.
            var provider = new WebTicketAuthProvider(ClosedUrl("/WebTicket/WebTicketService.svc"), null);
            var client = new ServiceClient<AgentProbeClient, IAgentProbe>(ClosedUrl("/RgsClients/AgentService.svc"), provider);
            Assert.Throws<WebTicketException>(() => client.GetWcfClient());
        }
    }
}
