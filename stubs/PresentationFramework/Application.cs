// Stand-in for WPF's PresentationFramework (tests only, under Mono): the members of System.Windows.Application (its main window and
// application-wide properties) and DesignerProperties that the program's logic reaches, without windows or rendering.
using System.Collections;
using System.Windows.Threading;

namespace System.Windows
{
    public delegate void StartupEventHandler(object sender, StartupEventArgs e);
    public delegate void ExitEventHandler(object sender, ExitEventArgs e);
    public class StartupEventArgs : EventArgs { }
    public class ExitEventArgs : EventArgs { }

    public class Application : DispatcherObject
    {
        public Application() { Current = this; }
        public static Application Current { get; private set; }
        public Window MainWindow { get; set; }
        public IDictionary Properties { get; } = Hashtable.Synchronized(new Hashtable());
        public event StartupEventHandler Startup;
        public event ExitEventHandler Exit;
        public void Shutdown() => Exit?.Invoke(this, new ExitEventArgs());
    }
}

namespace System.ComponentModel
{
    public static class DesignerProperties
    {
        public static bool GetIsInDesignMode(System.Windows.DependencyObject element) => false;
    }
}
