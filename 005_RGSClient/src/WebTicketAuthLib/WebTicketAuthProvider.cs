namespace RGSClient.WebTicketAuthLib
{
    using System;
    using System.IdentityModel.Selectors;
    using System.IdentityModel.Tokens;
    using System.Net;
    using System.ServiceModel;
    using System.ServiceModel.Channels;
    using System.ServiceModel.Description;
    using System.ServiceModel.Security.Tokens;
    using System.ServiceModel.Security;
    using System.Security.Cryptography.X509Certificates;
    using System.Xml;
    using System.IO;
    using System.Text;
    using System.Xml.Serialization;
    using RGSClient;
    using System.Diagnostics;

    /// <summary>
    /// The WebTicketAuthProvider will provide helpers for the web service clients to negotiate
    /// the service web ticket.
    /// </summary>
    public class WebTicketAuthProvider
    {
        private SecurityToken webTicket;
        private string serviceUri;

        private object mutex = new Object();

        /// <summary>
        /// Create the Web Ticket authentication provider. Web ticket will be acquired
        /// using windows authentication.
        /// </summary>
        /// <param name="serviceUri">The URI of the webticket service</param>
        public WebTicketAuthProvider(string serviceUri)
        {
            this.serviceUri = serviceUri;
            // The 256-bit client entropy is created once per provider and reused for every issue
            // request; the same key bytes are needed later to read the proof key from the
            // response.
            this.entropy = new BinarySecretSecurityToken(256);
            // Null credentials leave NetworkCredential empty, so the Windows identity of the
            // current process is used for the ticket request.
            this.userPassword = userPassword = userAcctDomain = userName = null;
        }

        /// <summary>
        /// Create the provider with explicit credentials for the ticket request; null credentials
        /// mean the Windows identity of the current process.
        /// </summary>
        public WebTicketAuthProvider(string serviceUri, NetworkCredential credential) : this(serviceUri)
        {
            if (credential != null)
            {
                userName = credential.UserName;
                userPassword = credential.Password;
                userAcctDomain = credential.Domain;
            }
        }

        /// <summary>
        /// This is helper method for the Web service client to create the client instance.
        /// </summary>
        /// <typeparam name="T">Service client type</typeparam>
        /// <typeparam name="U">Service contract type</typeparam>
        /// <param name="serviceUri">WCF service endpoint uri</param>
        /// <param name="proofToken">true to require proof token, false to not require proof token but bearer token</param>
        public T GetWcfClient<T, U>(string serviceUri, bool proofToken) where T : ClientBase<U> where U : class
        {
            try
            {
                Type channelType = (typeof(T));
                object[] args = new object[] {GetWebTickBinding(proofToken), new EndpointAddress(serviceUri)};
                T client = (T)Activator.CreateInstance(channelType, args);
                // The default ClientCredentials behavior is removed first because an endpoint
                // holds at most one behavior of each type; adding the ticket credentials while it
                // is still present would fail.
                client.ChannelFactory.Endpoint.Behaviors.Remove<ClientCredentials>();
                // The ticket is fetched or renewed at this point and fixed into the client. A
                // client kept past the ticket's ValidTo goes on sending the old ticket, so build a
                // new client after renewal.
                client.ChannelFactory.Endpoint.Behaviors.Add(new WebTicketClientCredentials(GetWebTicket()));
                return client;
            }
            catch (Exception ex)
            {
                throw new WebTicketException(ex);
            }
        }

        /// <summary>
        /// Return the custom binding WS2007 Federation with Transport Security and Secure Conversation.
        /// </summary>
        /// <param name="needProofToken">true to request proof token, false to not request proof token but bearer token</param>
        /// <returns>Custom WS2007 Federation binding</returns>
        private CustomBinding GetWebTickBinding(bool needProofToken)
        {
            // 104857600 bytes is 100 MB, used as the maximum received message size.
            const long maxMessageSize = 104857600L;
            var configBinding = new WS2007FederationHttpBinding(System.ServiceModel.WSFederationHttpSecurityMode.TransportWithMessageCredential);
            configBinding.MaxReceivedMessageSize = maxMessageSize;
            configBinding.ReaderQuotas.MaxStringContentLength = 103424;
            configBinding.UseDefaultWebProxy = false;
            configBinding.ProxyAddress = null;
            if (needProofToken)
            {
                configBinding.Security.Message.AlgorithmSuite = SecurityAlgorithmSuite.Basic256Sha256;
            }
            else
            {
                // A bearer ticket carries no proof key, so no algorithm suite is set; the
                // proof-token path requests Basic256Sha256 instead.
                configBinding.Security.Message.IssuedKeyType = SecurityKeyType.BearerKey;
            }

            CustomBinding customBinding = new CustomBinding(configBinding.CreateBindingElements());
            var transportSecurityElement = customBinding.Elements.Find<TransportSecurityBindingElement>();
            // Assumes the first endorsing supporting token is the secure-conversation parameters
            // produced by the federation binding; the cast throws if the binding layout differs,
            // and the exception is wrapped by the caller.
            var secureConversationParameters = (SecureConversationSecurityTokenParameters)transportSecurityElement.EndpointSupportingTokenParameters.Endorsing[0];

            //For a bearer token, on the client side, on the SecureConversationBinding, remove the wsu:timestamp.
            if (!needProofToken)
            {
                // The timestamp is removed only for the bearer case, as the comment above says;
                // the proof-token path keeps it.
                secureConversationParameters.BootstrapSecurityBindingElement.IncludeTimestamp = false;
            }

            int secureConversationBindingIndex = customBinding.Elements.IndexOf(transportSecurityElement);
            // Replaces the transport security element with the secure-conversation bootstrap
            // element, so the issued ticket is sent directly with each message instead of being
            // used to open a secure-conversation session first.
            customBinding.Elements[secureConversationBindingIndex] = secureConversationParameters.BootstrapSecurityBindingElement;

            var encodingElement = customBinding.Elements.Find<MessageEncodingBindingElement>();

            //SetMessageVersion to WSAdressing10.
            if (encodingElement != null)
            {
                (encodingElement as TextMessageEncodingBindingElement).MessageVersion = MessageVersion.Soap11WSAddressing10;
            }

            return customBinding;
        }

        /// <summary>
        /// Get web ticket from the WebTicket service.
        /// </summary>
        private SecurityToken GetWebTicket()
        {
            // One lock guards both the expiry check and the refresh, so concurrent callers cause
            // at most one issue request; the others wait and reuse the cached ticket.
            lock (mutex)
            {
                if (NeedNewWebTicket())
                {
                    MessageVersion messageVersion = MessageVersion.Soap11;
                    BasicHttpBinding clientBinding = new BasicHttpBinding();
                    clientBinding.Security.Mode = BasicHttpSecurityMode.Transport;
                    clientBinding.UseDefaultWebProxy = false;
                    clientBinding.ProxyAddress = null;
                    string fromUrl = serviceUri;
                    // The endpoint address should be the same as what is configured with the WCF client
                    // otherwise GLS will report cross site header. 
                    string toUrl = serviceUri;
                    RGSClient.CsWsProxy.WebTicketServiceClient wsClient = null;
                    {
                        try
                        {
                            clientBinding.Security.Transport.ClientCredentialType =
                                System.ServiceModel.HttpClientCredentialType.Windows;
                            wsClient = new RGSClient.CsWsProxy.WebTicketServiceClient(clientBinding,
                                new EndpointAddress(fromUrl));
                            wsClient.ClientCredentials.Windows.ClientCredential = new NetworkCredential(userName,
                                userPassword, userAcctDomain);

                            // A new GUID gives every request its own context, so responses to
                            // separate attempts cannot be confused.
                            Guid requestContext = Guid.NewGuid();
                            RequestSecurityToken rst = new RequestSecurityToken(requestContext.ToString(),
                                "http://docs.oasis-open.org/wss/oasis-wss-saml-token-profile-1.1#SAMLV1.1",
                                "http://schemas.xmlsoap.org/ws/2005/02/trust/Issue",
                                "http://docs.oasis-open.org/ws-sx/ws-trust/200512/SymmetricKey", null, entropy,
                                new EndpointAddress(toUrl), true);

                            Message request = Message.CreateMessage(messageVersion,
                                "http://docs.oasis-open.org/ws-sx/ws-trust/200512/RST/Issue", rst);

                            Message response = null;

                            try
                            {
                                var stopwatch = new Stopwatch();
                                stopwatch.Start();
                                // Copying the event to a local first keeps it from becoming null
                                // between the check and the call if a handler unsubscribes.
                                // BeginInvoke runs handlers asynchronously, so telemetry never
                                // blocks or fails the request; each attached handler is started
                                // on its own.
                                var notification = OnGetWebTicketAttempt;
                                if (notification != null)
                                {
                                    foreach (GetWebTicketAttemptNotification handler in notification.GetInvocationList())
                                    {
                                        handler.BeginInvoke(null, null);
                                    }
                                }
                                response = wsClient.IssueToken(request);
                                XmlReader reader = response.GetReaderAtBodyContents();
                                // The body is read out as a string and parsed again, so the
                                // response reader is no longer needed and the response can be
                                // closed in the finally block below.
                                var securityInf = reader.ReadOuterXml();
                                StringReader stringReader = new StringReader(securityInf);
                                reader = XmlReader.Create(stringReader, reader.Settings);
                                // The entropy key bytes let the proof key be computed from the
                                // server's entropy when the response carries combined entropy.
                                RequestSecurityTokenResponse rstr = RequestSecurityTokenResponse.CreateFrom(reader,
                                    entropy.GetKeyBytes(), true);
                                // The cached ticket is replaced only after a successful parse; on
                                // failure the old value stays in place and the exception goes to
                                // the caller.
                                webTicket = rstr.RequestedSecurityToken;
                                var succeeded = OnGetWebTicketSuccess;
                                if (succeeded != null)
                                {
                                    foreach (GetWebTicketSuccessNotification handler in succeeded.GetInvocationList())
                                    {
                                        handler.BeginInvoke(stopwatch.ElapsedMilliseconds, null, null);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                var failed = OnGetWebTicketFailed;
                                if (failed != null)
                                {
                                    foreach (GetWebTicketFailedNotification handler in failed.GetInvocationList())
                                    {
                                        handler.BeginInvoke(ex, null, null);
                                    }
                                }
                                // Every failure, including a fault from the service, reaches the
                                // caller as a WebTicketException holding the original exception as
                                // its inner exception.
                                throw new WebTicketException(ex);
                            }
                            finally
                            {
                                if (request != null)
                                {
                                    request.Close();
                                }
                                if (response != null)
                                {
                                    response.Close();
                                }
                            }
                        }
                        finally
                        {
                            // on a unexpected dispose event, the connection might be inconsistence
                            // we would shutdown connection for the client, and let the CloseTimeout
                            // dispose the connection since it is expected.
                            if (wsClient != null)
                            {
                                try
                                {
                                    // Close can throw if the channel is faulted; Abort then tears
                                    // it down so the finally block itself never throws and never
                                    // hides the real exception.
                                    wsClient.Close();
                                }
                                catch
                                {
                                    wsClient.Abort();
                                }
                            }
                        }
                    }
                }
                return webTicket;
            }
        }

        /// <summary>
        /// Get the web ticket string, in the form of bearer token.
        /// </summary>
        /// <returns>web ticket</returns>
        public string GetWebTicketStr()
        {
            StringBuilder sb = new StringBuilder();
            XmlWriter writer = XmlWriter.Create(sb);
            WSSecurityTokenSerializer tokenSerializer = new WSSecurityTokenSerializer();
            tokenSerializer.WriteToken(writer, GetWebTicket());
            writer.Flush();
            // Remove "<?xml version="1.0" ... if any exists
            if (sb.ToString().Trim().StartsWith("<?xml", System.StringComparison.InvariantCultureIgnoreCase))
            {
                int indexFirstClosingTag = sb.ToString().IndexOf("?>");
                if (indexFirstClosingTag > 0)
                {
                    sb.Remove(0, indexFirstClosingTag + 2);
                }
            }

            byte[] sbEncoded = System.Text.Encoding.ASCII.GetBytes(sb.ToString());
            // The result has the form "opaque=" followed by Base64 of the ASCII bytes. ASCII
            // encoding turns any non-ASCII character into '?', so the token XML must stay ASCII to
            // survive the round trip.
            return "opaque=" + Convert.ToBase64String(sbEncoded);
        }

        /// <summary>
        /// Check if the web ticket is expired, and need to get new from the service
        /// </summary>
        /// <returns>true if need new ticket, otherwise false</returns>
        public bool NeedNewWebTicket()
        {
            lock (mutex)
            {
                return (webTicket == null) ?
                    true : (DateTime.Now.ToUniversalTime().CompareTo(webTicket.ValidTo.AddMinutes(-1)) > 0);
            }
        }

        private string userName;
        private string userPassword;
        private string userAcctDomain;
        private BinarySecretSecurityToken entropy;

        /// <summary>
        /// Is called when a send for a web ticket is being attempted.
        /// </summary>
        public delegate void GetWebTicketAttemptNotification();

        /// <summary>
        /// Called to notify a send for a web ticket failed.
        /// </summary>
        /// <param name="ex">exception that caused the incident</param>
        public delegate void GetWebTicketFailedNotification(Exception ex);

        /// <summary>
        /// Called to notify a send for a web ticket was successful.
        /// </summary>
        /// <param name="millis">milliseconds taken</param>
        public delegate void GetWebTicketSuccessNotification(long millis);

        /// <summary>
        /// Is called when a send for a web ticket is being attempted.
        /// </summary>
        public event GetWebTicketAttemptNotification OnGetWebTicketAttempt;

        /// <summary>
        /// Called when a send for a web ticket fails, used for telemetry.
        /// </summary>
        public event GetWebTicketFailedNotification OnGetWebTicketFailed;

        /// <summary>
        /// Called when a send for a web ticket is success, used for telemetry.
        /// </summary>
        public event GetWebTicketSuccessNotification OnGetWebTicketSuccess;

        /// <summary>
        /// Retrieves the service endpoint URI, and web ticket endpoint URI from the service metadata. Use the returned
        /// endpoints to create the WCF service client.
        /// </summary>
        /// <param name="type">WCF service client type</param>
        /// <param name="metadataUri">GLS server metadata URI</param>
        /// <param name="serviceEndpoint">service endpoint URI from the metadata</param>
        /// <param name="wtServiceEndpoint">web ticket service endpoint URI from the metadata</param>
        public static void ResolveEndpointsForWebTicketAuth(Type type, string metadataUri, out string serviceEndpoint,
            out string wtServiceEndpoint)
        {
            ServiceEndpointCollection endpoints = null;
            try
            {
                // Only InvalidOperationException is wrapped here; other exceptions from Resolve
                // reach the caller unwrapped.
                endpoints = MetadataResolver.Resolve(type, new EndpointAddress(metadataUri));
            }
            catch (InvalidOperationException ex)
            {
                throw new WebTicketException("Failed to download the metadata from " + metadataUri, ex);
            }

            foreach (var endpoint in endpoints)
            {
                CustomBinding customBinding = endpoint.Binding as CustomBinding;
                if (customBinding != null)
                {
                    foreach (BindingElement bindingElement in customBinding.Elements)
                    {
                        TransportSecurityBindingElement transportBindingElement =
                            bindingElement as TransportSecurityBindingElement;
                        if (transportBindingElement != null)
                        {
                            SupportingTokenParameters supportingTokenParameters =
                                transportBindingElement.EndpointSupportingTokenParameters;
                            IssuedSecurityTokenParameters issuedTokenParameters = null;

                            // Endorsing tokens are checked before signed tokens, and only the
                            // first entry of each list is examined.
                            if (supportingTokenParameters.Endorsing.Count > 0)
                            {
                                issuedTokenParameters =
                                    supportingTokenParameters.Endorsing[0] as IssuedSecurityTokenParameters;
                            }
                            else if (supportingTokenParameters.Signed.Count > 0)
                            {
                                issuedTokenParameters =
                                    supportingTokenParameters.Signed[0] as IssuedSecurityTokenParameters;
                            }

                            // The first endpoint whose issued-token parameters give an issuer
                            // address wins; the remaining endpoints are not looked at.
                            if (issuedTokenParameters != null && null != issuedTokenParameters.IssuerAddress)
                            {
                                wtServiceEndpoint = issuedTokenParameters.IssuerAddress.Uri.ToString();
                                serviceEndpoint = endpoint.Address.Uri.ToString();
                                return;
                            }
                        }
                    }
                }
            }
            // This is reached when no endpoint has a custom binding with an issuer address, and
            // also when the metadata contains no endpoints at all.
            throw new WebTicketException("Failed to find the web ticket service address in the service metadata.");
        }
    }

    /// <summary>
    /// The WebTicketClientCredentials class will override the CreateSecurityTokenManager to return Web
    /// Ticket security token manager to the WCF runtime.
    /// </summary>
    class WebTicketClientCredentials : ClientCredentials
    {
        SecurityToken token;
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="token">Web ticket to used</param>
        public WebTicketClientCredentials(SecurityToken token)
        {
            this.SupportInteractive = false;
            this.token = token;
        }

        /// <summary>
        /// Constructor. Called by CloneCore()
        /// </summary>
        /// <param name="other">copy other credentials</param>
        protected WebTicketClientCredentials(WebTicketClientCredentials other)
            : base(other)
        {
            // The copy constructor copies the token, so a clone made through CloneCore holds the
            // same ticket.
            this.SupportInteractive = false;
            this.token = other.token;
        }

        /// <summary>
        /// Make a copy of this instance.
        /// </summary>
        /// <returns>A copy of this instance</returns>
        protected override ClientCredentials CloneCore()
        {
            return new WebTicketClientCredentials(this);
        }

        /// <summary>
        /// Create a Web Ticket Security Token Manager with the web ticket
        /// </summary>
        /// <returns>A Web Ticket Security Token Manager object</returns>
        public override SecurityTokenManager CreateSecurityTokenManager()
        {
            // The ticket passed here was fixed when the client was built; renewal in the provider
            // does not reach credentials that already exist.
            return new WebTicketSecurityTokenManager(this, token);
        }
    }

    /// <summary>
    /// The WebTicketSecurityTokenManager class will override the CreateSecurityTokenProvider method
    /// to return the WebTicketSecurityTokenProvider class.
    /// </summary>
    class WebTicketSecurityTokenManager : ClientCredentialsSecurityTokenManager
    {
        SecurityToken token;
        WebTicketClientCredentials credentials;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="credentials">The containing security token manager</param>
        /// <param name="token">Web ticket</param>
        public WebTicketSecurityTokenManager(WebTicketClientCredentials credentials, SecurityToken token)
            : base(credentials)
        {
            this.credentials = credentials;
            this.token = token;
        }

        /// <summary>
        /// Create a Web Ticket Security Token Provider.
        /// </summary>
        /// <param name="tokenRequirement">security token requirement</param>
        /// <returns>A web ticket security token provider</returns>
        public override SecurityTokenProvider CreateSecurityTokenProvider(SecurityTokenRequirement tokenRequirement)
        {
            // The same ticket is returned for every token requirement, whatever the requirement
            // asks for.
            return new WebTicketSecurityTokenProvider(token);
        }
    }

    /// <summary>
    /// The WebTicketSecurityTokenProvider class is the actual class that will hand over the Web ticket
    /// to the WCF runtime.
    /// </summary>
    class WebTicketSecurityTokenProvider : SecurityTokenProvider
    {
        private SecurityToken token;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="token">token passed to the WCF runtime</param>
        public WebTicketSecurityTokenProvider(SecurityToken token)
        {
            this.token = token;
        }

        /// <summary>
        /// Returns the web ticket.
        /// </summary>
        /// <param name="timeout">The allowed time to retrieve the security token</param>
        /// <returns>The web ticket to use to the WCF runtime</returns>
        protected override SecurityToken GetTokenCore(TimeSpan timeout)
        {
            // The timeout is ignored because the token is already in memory, and the same instance
            // is returned on every call.
            return this.token;
        }
    }

    /// <summary>
    /// WebTicketException class wraps all the unexpected exception thrown by the methods in this class.
    /// Caller needs to check any further details in the inner exception.
    /// </summary>
    public class WebTicketException : ApplicationException
    {
        internal WebTicketException(string message) : base(message)
        {
        }

        internal WebTicketException(Exception inner)
            : this("A WebTicketException has occurred.", inner)
        {
        }

        internal WebTicketException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }
}
