// Stand-in for System.DirectoryServices.AccountManagement (tests only, under Mono): a machine with no directory that
// knows the current user, so UserPrincipal.Current throws NoMatchingPrincipalException, as documented for a current
// user whose principal cannot be found, and no principal is ever made.
namespace System.DirectoryServices.AccountManagement
{
    public abstract class Principal
    {
        internal Principal() { }
        public string UserPrincipalName => null;
    }

    public class UserPrincipal : Principal
    {
        UserPrincipal() { }

        public static UserPrincipal Current =>
            throw new NoMatchingPrincipalException("The principal of the current user could not be found: no domain or machine directory here.");
    }

    // The real exception derives from PrincipalException, which the program does not name.
    public class NoMatchingPrincipalException : SystemException
    {
        public NoMatchingPrincipalException(string message) : base(message) { }
    }
}
