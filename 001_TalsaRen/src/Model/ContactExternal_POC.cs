/*
 * Concrete EWS-derived contact kind with no members of its own.
 */
namespace TalsaRen.Model
{
	public class ContactExternal_POC : ContactExternal_EWS
	{
	}
}
