// Part of the test-only PresentationFramework stand-in: System.Windows.WindowState (the main window is restored when minimized).
namespace System.Windows
{
    public enum WindowState { Normal, Minimized, Maximized }
}
