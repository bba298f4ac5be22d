// Part of the test-only PresentationFramework stand-in: System.Windows.Window, the base of the program's windows. Nothing is
// drawn: activating a window only marks it active.
namespace System.Windows
{
    public class Window : System.Windows.Controls.ContentControl
    {
        public bool IsActive { get; private set; }
        public WindowState WindowState { get; set; }
        public bool Activate() => IsActive = true;
        // A dialog nobody answers.
        public bool? ShowDialog() => null;
    }
}
