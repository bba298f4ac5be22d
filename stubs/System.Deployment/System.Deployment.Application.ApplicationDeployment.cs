// Stand-in for System.Deployment's ApplicationDeployment (ClickOnce; tests only, under Mono): a program that was not
// network-deployed. There is no current deployment, so CurrentDeployment throws as it does for such a program and
// no instance is ever made; its instance members are there for the program's calls to bind.
using System.ComponentModel;

namespace System.Deployment.Application
{
    public sealed class ApplicationDeployment
    {
        ApplicationDeployment() { }

        public static bool IsNetworkDeployed => false;

        public static ApplicationDeployment CurrentDeployment =>
            throw new InvalidDeploymentException("The application was not deployed by ClickOnce.");

        public event AsyncCompletedEventHandler UpdateCompleted { add { } remove { } }
        public event DeploymentProgressChangedEventHandler UpdateProgressChanged { add { } remove { } }

        public bool CheckForUpdate() => false;
        public void UpdateAsync() { }
    }

    // The real exception derives from DeploymentException, which the program does not name.
    public class InvalidDeploymentException : SystemException
    {
        public InvalidDeploymentException(string message) : base(message) { }
    }
}
