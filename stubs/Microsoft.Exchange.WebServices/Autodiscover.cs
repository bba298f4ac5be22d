// Stand-in for the EWS managed API Autodiscover client (Microsoft.Exchange.WebServices.Autodiscover), answered by the
// in-memory Exchange server: the EWS URL (https://<domain>/EWS/Exchange.asmx) and the public folder mailbox (the
// user's own address). Without a Domain the lookup goes through a redirect to autodiscover.<user's domain>, which the
// validation callback must accept. Answers InvalidRequest when no setting is asked for, InvalidUser for a bad address.
using System;
using System.Collections.Generic;
using Microsoft.Exchange.WebServices.Data;

namespace Microsoft.Exchange.WebServices.Autodiscover
{
    public delegate bool AutodiscoverRedirectionUrlValidationCallback(string redirectionUrl);
    public enum AutodiscoverErrorCode { NoError, InvalidUser, InvalidRequest }
    public enum UserSettingName { InternalEwsUrl, ExternalEwsUrl, PublicFolderInformation }

    public sealed class AutodiscoverError
    {
        internal AutodiscoverError(string message) { Message = message; }
        public string Message { get; }
    }

    public sealed class AutodiscoverRemoteException : Exception
    {
        internal AutodiscoverRemoteException(string message, AutodiscoverError error) : base(message) { Error = error; }
        public AutodiscoverError Error { get; }
    }

    public sealed class GetUserSettingsResponse
    {
        internal readonly Dictionary<UserSettingName, object> Settings = new Dictionary<UserSettingName, object>();
        public AutodiscoverErrorCode ErrorCode { get; internal set; }
        public string ErrorMessage { get; internal set; }

        public bool TryGetSettingValue<T>(UserSettingName setting, out T value)
        {
            bool found = Settings.TryGetValue(setting, out object v) && v is T;
            value = found ? (T)v : default(T);
            return found;
        }
    }

    public sealed class AutodiscoverService : ExchangeServiceBase
    {
        public AutodiscoverService() { }
        /// <summary>
        /// The requested server version is ignored in this stub, whereas the EWS managed API uses
        /// it as the Exchange version it asks the server for.
        /// </summary>
        public AutodiscoverService(ExchangeVersion requestedServerVersion) { }
        public string Domain { get; set; }
        /// <summary>
        /// This stub never reads EnableScpLookup, so no service connection point lookup is ever
        /// tried; in the EWS managed API this flag decides whether Autodiscover first looks the
        /// endpoint up in Active Directory.
        /// </summary>
        public bool EnableScpLookup { get; set; }
        public bool? IsExternal { get; private set; }
        public AutodiscoverRedirectionUrlValidationCallback RedirectionUrlValidationCallback { get; set; }

        public GetUserSettingsResponse GetUserSettings(string userSmtpAddress, params UserSettingName[] userSettingNames)
        {
            var response = new GetUserSettingsResponse();
            int at = userSmtpAddress?.IndexOf('@') ?? -1;
            if (userSettingNames == null || userSettingNames.Length == 0)
            {
                response.ErrorCode = AutodiscoverErrorCode.InvalidRequest;
                response.ErrorMessage = "No user settings were requested.";
                return response;
            }
            if (at <= 0 || at == userSmtpAddress.Length - 1)
            {
                response.ErrorCode = AutodiscoverErrorCode.InvalidUser;
                response.ErrorMessage = $"Invalid user: '{userSmtpAddress}'";
                return response;
            }
            if (string.IsNullOrEmpty(Domain))
            {
                string host = "autodiscover." + userSmtpAddress.Substring(at + 1);
                if (RedirectionUrlValidationCallback == null || !RedirectionUrlValidationCallback($"https://{host}/autodiscover/autodiscover.svc"))
                    throw new AutodiscoverLocalException("The Autodiscover service couldn't be located.");
                Domain = host;
            }
            Trace("AutodiscoverRequest", $"<GetUserSettings Domain=\"{Domain}\" User=\"{userSmtpAddress}\" />");
            IsExternal = false;
            foreach (UserSettingName name in userSettingNames)
                response.Settings[name] = name == UserSettingName.PublicFolderInformation ? userSmtpAddress : $"https://{Domain}/EWS/Exchange.asmx";
            return response;
        }
    }
}
