// Part of the test-only PresentationFramework stand-in: System.Windows.FrameworkElement, the base of the program's controls (loaded when the program's types are listed, as WCF's configuration lookup does).
namespace System.Windows
{
    public class FrameworkElement : DependencyObject
    {
        public object DataContext { get; set; }
    }
}
