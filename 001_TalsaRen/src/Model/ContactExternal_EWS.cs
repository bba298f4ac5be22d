/*
 * Abstract base adding EWSId; IsTypeCSS is true for all its subclasses.
 */
using TalsaRen.Model;

namespace TalsaRen.Model
{
    public abstract class ContactExternal_EWS : ContactExternal
    {
        public string EWSId { get; set; }
    }
}
