// Part of the test-only PresentationFramework stand-in: System.Windows.Window, the base of the program's windows.
namespace System.Windows
{
    public class Window : System.Windows.Controls.ContentControl
    {
        // A dialog nobody answers.
        public bool? ShowDialog() => null;
    }
}
