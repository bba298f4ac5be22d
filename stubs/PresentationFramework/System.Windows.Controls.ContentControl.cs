// Part of the test-only PresentationFramework stand-in: System.Windows.Controls.ContentControl, a base of the program's controls and windows.
namespace System.Windows.Controls
{
    public class ContentControl : Control { }
}
