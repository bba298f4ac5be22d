/*
 * Reads and changes the signed-in user's call forwarding through UCWA links. Each call starts from
 * the me address, GETs it and follows its callForwardingSettings link. Changes then follow one or
 * two action links and POST to the last, so no link is kept between calls. Reads return null on
 * any failure. Changes return the last HTTP status, or 0 after an exception, which is also
 * reported through the app's OnErrorReported.
 */
namespace RGSClient
{
    using System;
    using System.Net;
    using System.Net.Http;
    using System.Threading;
    using System.Threading.Tasks;

    /// <summary>
    /// The signed-in user (the me resource) and its call forwarding settings.
    /// </summary>
    public class UcwaMe
    {
        private readonly UcwaApp app;
        /// <summary>
        /// The me resource's self link, which is the starting point of every request.
        /// </summary>
        private readonly Uri self;

        internal UcwaMe(UcwaApp app, Uri self)
        {
            this.app = app;
            this.self = self;
        }

        /// <summary>The activeSetting of callForwardingSettings, or null when it can't be read.</summary>
        public async Task<string> GetForwardingSetting(CancellationToken cancel) =>
            (string)(await GetForwardingSettings())?.Json["activeSetting"];

        /// <summary>The unansweredCallHandling of callForwardingSettings, or null when it can't be read.</summary>
        public async Task<string> GetForwardingUnansweredCallHandling(CancellationToken cancel) =>
            (string)(await GetForwardingSettings())?.Json["unansweredCallHandling"];

        /// <summary>Forwards calls at once to the target, or turns forwarding off when there is none.</summary>
        public Task<UcwaAppOperationResult> SetForwarding(string target) =>
            string.IsNullOrEmpty(target) ? SetForwarding_TurnOff() : SetForwarding_Custom(target);

        public Task<UcwaAppOperationResult> SetForwarding_TurnOff() => Post("turnOffCallForwarding", null);

        public Task<UcwaAppOperationResult> SetForwarding_Voicemail() => Post("immediateForwardSettings", "immediateForwardToVoicemail");

        /// <summary>Forwards calls at once to a number (as tel URI) or a contact (as sip URI).</summary>
        public Task<UcwaAppOperationResult> SetForwarding_Custom(string destination)
        {
            string target = destination.StartsWith("sip:", StringComparison.OrdinalIgnoreCase) || destination.StartsWith("tel:", StringComparison.OrdinalIgnoreCase)
                ? destination : (destination.Contains("@") ? "sip:" : "tel:") + destination;
            return Post("immediateForwardSettings", "immediateForwardToContact", target);
        }

        private async Task<UcwaResponse> GetForwardingSettings()
        {
            try
            {
                var me = await app.Transport.Send(HttpMethod.Get, self, null);
                Uri settings = me.Link("callForwardingSettings");
                // A me resource without the link gives null rather than an error.
                if (settings == null) return null;
                var reply = await app.Transport.Send(HttpMethod.Get, settings, null);
                return reply.Status == HttpStatusCode.OK ? reply : null;
            }
            catch (Exception ex)
            {
                app.ReportError(ex);
                return null;
            }
        }

        /// <summary>Follows link (and then sublink) from callForwardingSettings and posts to the last one.</summary>
        private async Task<UcwaAppOperationResult> Post(string link, string sublink, string target = null)
        {
            try
            {
                var me = await app.Transport.Send(HttpMethod.Get, self, null);
                if (me.Status != HttpStatusCode.OK) return new UcwaAppOperationResult(me.Status);
                // A missing link throws, which lands in the catch and returns status 0.
                var resource = await app.Transport.Send(HttpMethod.Get, me.Link("callForwardingSettings") ?? throw new InvalidOperationException("No callForwardingSettings link on me."), null);
                if (resource.Status != HttpStatusCode.OK) return new UcwaAppOperationResult(resource.Status);
                Uri action = resource.Link(link);
                // With a sublink, the first link names an intermediate resource that holds the
                // action link. turnOffCallForwarding has no sublink and is posted directly.
                if (sublink != null && action != null)
                {
                    resource = await app.Transport.Send(HttpMethod.Get, action, null);
                    if (resource.Status != HttpStatusCode.OK) return new UcwaAppOperationResult(resource.Status);
                    action = resource.Link(sublink);
                }
                if (action == null) throw new InvalidOperationException($"No {sublink ?? link} link on the forwarding settings.");
                // Adds target as an escaped query parameter, joined with & when the link already
                // has a query. For example, ?x=1 with tel:123 gives ?x=1&target=tel%3A123.
                if (target != null) action = new Uri(action + (action.Query.Length > 0 ? "&" : "?") + "target=" + Uri.EscapeDataString(target));
                // The POST has no body, because the settings travel only in the address.
                var reply = await app.Transport.Send(HttpMethod.Post, action, null);
                return new UcwaAppOperationResult(reply.Status);
            }
            catch (Exception ex)
            {
                app.ReportError(ex);
                return new UcwaAppOperationResult(0);
            }
        }
    }
}
