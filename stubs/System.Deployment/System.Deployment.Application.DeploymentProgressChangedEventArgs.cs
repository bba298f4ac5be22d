// Part of the test-only System.Deployment stand-in: the progress of a ClickOnce update, which never runs here.
using System.ComponentModel;

namespace System.Deployment.Application
{
    public delegate void DeploymentProgressChangedEventHandler(object sender, DeploymentProgressChangedEventArgs e);

    public class DeploymentProgressChangedEventArgs : ProgressChangedEventArgs
    {
        internal DeploymentProgressChangedEventArgs() : base(0, null) { }
        public long BytesCompleted { get; }
        public long BytesTotal { get; }
    }
}
