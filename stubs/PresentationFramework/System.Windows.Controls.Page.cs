// Part of the test-only PresentationFramework stand-in: System.Windows.Controls.Page, the base of the program's pages.
namespace System.Windows.Controls
{
    public class Page : FrameworkElement { }
}
