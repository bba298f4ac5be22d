// Part of the test-only PresentationFramework stand-in: System.Windows.Controls.DataTemplateSelector, the base of the program's template selectors.
namespace System.Windows.Controls
{
    public class DataTemplateSelector { }
}
