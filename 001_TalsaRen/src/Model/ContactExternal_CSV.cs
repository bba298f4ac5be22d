/*
 * Concrete contact kind outside the EWS branch, so IsTypeCSS is false.
 */
namespace TalsaRen.Model
{
	public class ContactExternal_CSV : ContactExternal
	{
	}
}
