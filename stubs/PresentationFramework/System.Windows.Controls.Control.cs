// Part of the test-only PresentationFramework stand-in: System.Windows.Controls.Control, a base of the program's controls.
namespace System.Windows.Controls
{
    public class Control : FrameworkElement { }
}
