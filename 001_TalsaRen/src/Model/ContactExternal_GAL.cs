/*
 * EWS-derived contact kind that adds a nullable PersonaFilled flag.
 */
namespace TalsaRen.Model
{
	public class ContactExternal_GAL : ContactExternal_EWS
	{
		public bool? PersonaFilled { get; set; }
	}
}
