// Stand-in for the Lync SDK utilities (Microsoft.Lync.Utilities): SipUtilities.GetSmtpFromSip, the mail address of a SIP URI.
using System;

namespace Microsoft.Lync.Utilities
{
    public static class SipUtilities
    {
        // "sip:jane.doe@example.org" gives "jane.doe@example.org"; URI parameters after ';' are left off.
        public static string GetSmtpFromSip(string sip)
        {
            if (sip == null) return null;
            var address = sip.StartsWith("sip:", StringComparison.OrdinalIgnoreCase) ? sip.Substring(4) : sip;
            var semicolon = address.IndexOf(';');
            return semicolon < 0 ? address : address.Substring(0, semicolon);
        }
    }
}
