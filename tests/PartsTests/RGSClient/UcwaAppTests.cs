/*
 * Exercises UcwaApp sign-in and call forwarding against a UcwaTestServer that each test gets
 * afresh, because xUnit makes a new instance of the class for every test and calls Dispose after
 * it. The constructor registers one user and points discovery at that server. Each test then signs
 * in and checks both what the app reports and the forwarding state the server records.
 */
using System;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using RGSClient;
using UcwaServer;
using Xunit;

namespace PartsTests.RGSClient
{
    public class UcwaAppTests : IDisposable
    {
        private const string Sip = "sip:alice@contoso.test";
        private readonly UcwaTestServer server = new UcwaTestServer();
        private readonly UcwaApp app = new UcwaApp(true);

        public UcwaAppTests()
        {
            // The successful sign-ins pass this password, and the refused sign-in passes one that
            // does not match it.
            server.Users["alice@contoso.test"] = "pa55";
            app.DiscoveryUrls = new[] { server.DiscoveryUrl };
        }

        public void Dispose()
        {
            app.Transport.Client.Dispose();
            server.Dispose();
        }

        [Fact]
        public async Task PasswordSignInThenForwardingOffVoicemailAndCustom()
        {
            Assert.Equal(HttpStatusCode.OK, await app.SignIn(Sip, new NetworkCredential("alice@contoso.test", "pa55")));
            Assert.True(app.IsSignedIn);
            Assert.False(app.IsSfBOnline);
            // The expected refresh time is 28800 − 300 = 28500 seconds, that is 7 h 55 min.
            Assert.Equal(TimeSpan.FromSeconds(28800 - 300), app.RefreshTime);

            Assert.True((await app.Me.SetForwarding_Voicemail()).IsSuccessStatus);
            Assert.Equal("Voicemail", server.ImmediateForwardTarget);
            Assert.Equal("ImmediateForward", await app.Me.GetForwardingSetting(CancellationToken.None));

            // A bare number is sent as a tel: address and an address with @ as a sip: address;
            // both set the server's target to Contact.
            Assert.True((await app.Me.SetForwarding_Custom("+15551234")).IsSuccessStatus);
            Assert.Equal("Contact", server.ImmediateForwardTarget);
            Assert.Equal("tel:+15551234", server.ForwardTo);
            Assert.True((await app.Me.SetForwarding_Custom("bob@contoso.test")).IsSuccessStatus);
            Assert.Equal("sip:bob@contoso.test", server.ForwardTo);

            Assert.True((await app.Me.SetForwarding_TurnOff()).IsSuccessStatus);
            Assert.Equal("Off", await app.Me.GetForwardingSetting(CancellationToken.None));
            // With forwarding off, unanswered-call handling still reads back as Voicemail.
            Assert.Equal("Voicemail", await app.Me.GetForwardingUnansweredCallHandling(CancellationToken.None));

            // A tel: address switches the server to ImmediateForward, and null switches it back to
            // Off.
            await app.Me.SetForwarding("tel:+15550000");
            Assert.Equal("ImmediateForward", server.ActiveSetting);
            await app.Me.SetForwarding(null);
            Assert.Equal("Off", server.ActiveSetting);
        }

        [Fact]
        public async Task WindowsSignInAndEventChannelReportsForwardingChange()
        {
            var received = new TaskCompletionSource<UcwaEventsData>();
            // TrySetResult completes the source with the first notification and ignores later
            // ones, so repeated events cannot throw.
            app.OnEventNotificationsReceived += e => received.TrySetResult(e);
            Assert.Equal(HttpStatusCode.OK, await app.SignIn("alice@contoso.test"));
            Assert.True((await app.Me.SetForwarding_Voicemail()).IsSuccessStatus);
            // WhenAny returns whichever task ends first, so if no notification arrives within 10
            // seconds the delay wins and Assert.Same fails instead of the test hanging.
            Assert.Same(received.Task, await Task.WhenAny(received.Task, Task.Delay(10000)));
            Assert.Contains("callForwardingSettings", (await received.Task).OuterXml);
        }

        [Fact]
        public async Task RefusedSignInGivesStatusAndNotSignedIn()
        {
            Assert.Equal(HttpStatusCode.BadRequest, await app.SignIn(Sip, new NetworkCredential("alice@contoso.test", "wrong")));
            Assert.False(app.IsSignedIn);
            Assert.Null(app.Me);
        }

        [Fact]
        public async Task DiscoveryFallsBackToTheNextAddress()
        {
            // ClosedUrl gives an address on a port nothing listens on, with https swapped for
            // http, so sign-in must fail on it and then succeed through the server's address that
            // follows.
            app.DiscoveryUrls = new[] { WebTicketAuthProviderTests.ClosedUrl("/{0}").Replace("https", "http"), server.DiscoveryUrl };
            Assert.Equal(HttpStatusCode.OK, await app.SignIn(Sip, new NetworkCredential("alice@contoso.test", "pa55")));
        }
    }
}
