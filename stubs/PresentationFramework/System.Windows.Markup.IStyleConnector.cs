// Part of the test-only PresentationFramework stand-in: System.Windows.Markup.IStyleConnector, implemented by the program's compiled XAML.
namespace System.Windows.Markup
{
    public interface IStyleConnector
    {
        void Connect(int connectionId, object target);
    }
}
