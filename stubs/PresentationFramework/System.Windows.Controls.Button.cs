// Part of the test-only PresentationFramework stand-in: System.Windows.Controls.Button, the base of the program's buttons.
namespace System.Windows.Controls
{
    public class Button : ContentControl { }
}
