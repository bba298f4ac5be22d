// Part of the test-only PresentationFramework stand-in: System.Windows.Controls.UserControl, the base of the program's user controls.
namespace System.Windows.Controls
{
    public class UserControl : ContentControl { }
}
