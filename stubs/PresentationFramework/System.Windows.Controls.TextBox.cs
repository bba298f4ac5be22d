// Part of the test-only PresentationFramework stand-in: System.Windows.Controls.TextBox (the type of a dialog's named text boxes).
namespace System.Windows.Controls
{
    public class TextBox : Control { }
}
