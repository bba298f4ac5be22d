using TalsaRen.Model;
using System.Collections.Generic;

namespace TalsaRen.Helpers
{
    /// <summary>
    /// Two contacts count as the same when their EWSId values match, whatever their other fields
    /// hold.
    /// </summary>
    internal class ContactExternal_EWS_Comparer: EqualityComparer<ContactExternal_EWS>
    {
        public override bool Equals(ContactExternal_EWS x, ContactExternal_EWS y)
        {
            // if they are both null, treat them as equal
            if (x == null && y == null)
                return true;

            // if one is null and the other isn't, treat them as not equal
            if (x == null || y == null)
                return false;

            return x.EWSId == y.EWSId;
        }

        public override int GetHashCode(ContactExternal_EWS obj)
        {
            // A null object or a null EWSId hashes to 0, which keeps hashing consistent with
            // Equals.
            return obj?.EWSId?.GetHashCode() ?? 0;
        }
    }
}
