// Stand-in for the EWS managed API (Microsoft.Exchange.WebServices.Data): the service classes, credentials, tracing,
// enums and exceptions the program calls. Requests go to the in-memory Exchange server in Store.cs.
using System;
using System.Collections.Generic;
using System.Net;

namespace Microsoft.Exchange.WebServices.Data
{
    /// <summary>
    /// Imitates the EWS managed API's service, credentials, tracing, enums and exceptions; requests
    /// go through Request, which checks Url, traces and then hands the work to the in-memory Store.
    /// </summary>
    public enum ExchangeVersion { Exchange2013 }
    public enum TraceFlags { None, All }
    public enum EventType { Created, Modified }
    public enum LegacyFreeBusyStatus { Free, Tentative, Busy, OOF }

    public interface ITraceListener { void Trace(string traceType, string traceMessage); }

    public abstract class ExchangeCredentials
    {
        internal ExchangeCredentials() { }
        public static implicit operator ExchangeCredentials(NetworkCredential credentials) => new WebCredentials(credentials);
    }

    internal sealed class WebCredentials : ExchangeCredentials
    {
        internal readonly NetworkCredential Credentials;
        internal WebCredentials(NetworkCredential credentials) { Credentials = credentials; }
    }

    public sealed class OAuthCredentials : ExchangeCredentials
    {
        internal readonly string Token;
        public OAuthCredentials(string token) { Token = token; }
    }

    public abstract class ExchangeServiceBase
    {
        internal ExchangeServiceBase() { }
        public ExchangeCredentials Credentials { get; set; }
        public bool UseDefaultCredentials { get; set; }
        public string UserAgent { get; set; }
        public string ClientRequestId { get; set; }
        public bool ReturnClientRequestId { get; set; }
        public bool SendClientLatencies { get; set; }
        public bool TraceEnabled { get; set; }
        public TraceFlags TraceFlags { get; set; }
        public ITraceListener TraceListener { get; set; }
        public IDictionary<string, string> HttpHeaders { get; } = new Dictionary<string, string>();

        internal void Trace(string traceType, string message)
        {
            if (TraceEnabled && TraceFlags != TraceFlags.None) TraceListener?.Trace(traceType, message);
        }
    }

    public sealed class ExchangeServerInfo
    {
        internal ExchangeServerInfo(int majorVersion, string versionString) { MajorVersion = majorVersion; VersionString = versionString; }
        public int MajorVersion { get; }
        public string VersionString { get; }
    }

    public sealed partial class ExchangeService : ExchangeServiceBase
    {
        /// <summary>
        /// The requested version is ignored here, where the EWS API keeps it as
        /// RequestedServerVersion, and ExchangeVersion offers only Exchange2013.
        /// </summary>
        public ExchangeService(ExchangeVersion requestedServerVersion) { }
        public Uri Url { get; set; }
        // Filled in by the first request that reaches the server.
        public ExchangeServerInfo ServerInfo { get; private set; }

        internal void Request(string name)
        {
            if (Url == null) throw new ServiceLocalException("The Url property on the ExchangeService object must be set.");
            Trace("EwsRequest", $"<{name} Url=\"{Url}\" ClientRequestId=\"{ClientRequestId}\" />");
            ServerInfo = Store.ServerInfo;
        }

        public FindFoldersResults FindFolders(FolderId parentFolderId, SearchFilter searchFilter, FolderView view)
        {
            Request("FindFolder");
            // The view's Offset is ignored (0 is always passed) and whether more folders remain is
            // thrown away, where the EWS API pages folder results by Offset.
            var page = Store.Find<Folder>(this, parentFolderId, searchFilter, 0, view.PageSize, view.Traversal == FolderTraversal.Deep, false, out _);
            return new FindFoldersResults(page);
        }
        public FindFoldersResults FindFolders(FolderId parentFolderId, FolderView view) => FindFolders(parentFolderId, null, view);
        public FindFoldersResults FindFolders(WellKnownFolderName parentFolderName, SearchFilter searchFilter, FolderView view) => FindFolders(new FolderId(parentFolderName, null), searchFilter, view);
        public FindFoldersResults FindFolders(WellKnownFolderName parentFolderName, FolderView view) => FindFolders(new FolderId(parentFolderName, null), null, view);

        public FindItemsResults<Item> FindItems(FolderId parentFolderId, SearchFilter searchFilter, ItemView view)
        {
            Request("FindItem");
            var page = Store.Find<Item>(this, parentFolderId, searchFilter, view.Offset, view.PageSize, false, true, out bool more);
            return new FindItemsResults<Item>(page, more);
        }
        public FindItemsResults<Item> FindItems(FolderId parentFolderId, ItemView view) => FindItems(parentFolderId, null, view);

        public StreamingSubscription SubscribeToStreamingNotifications(IEnumerable<FolderId> folderIds, params EventType[] eventTypes)
        {
            Request("Subscribe");
            return new StreamingSubscription(this, Store.FolderUniqueIds(folderIds), eventTypes);
        }
    }

    public class ServiceLocalException : Exception { public ServiceLocalException(string message) : base(message) { } }
    public sealed class AutodiscoverLocalException : ServiceLocalException { public AutodiscoverLocalException(string message) : base(message) { } }
    public sealed class ServiceVersionException : ServiceLocalException { public ServiceVersionException(string message) : base(message) { } }
    public class ServiceRequestException : Exception { public ServiceRequestException(string message, Exception innerException) : base(message, innerException) { } }
    public class ServiceResponseException : Exception { public ServiceResponseException(string message) : base(message) { } }
}
