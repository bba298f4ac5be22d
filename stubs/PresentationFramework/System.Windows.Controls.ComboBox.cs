// Part of the test-only PresentationFramework stand-in: System.Windows.Controls.ComboBox (the type of a dialog's named lists).
namespace System.Windows.Controls
{
    public class ComboBox : Control { }
}
