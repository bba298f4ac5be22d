// Part of the test-only PresentationCore stand-in: System.Windows.Media.Brushes and SolidColorBrush, the shared brushes a call's
// hold colour switches between (compared by reference, so each is one instance).
namespace System.Windows.Media
{
    public sealed class SolidColorBrush : Brush { }

    public static class Brushes
    {
        public static SolidColorBrush White { get; } = new SolidColorBrush();
        public static SolidColorBrush Red { get; } = new SolidColorBrush();
    }
}
