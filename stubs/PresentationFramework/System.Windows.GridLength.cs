// Part of the test-only PresentationFramework stand-in: System.Windows.GridLength, the type of the panel-size settings.
namespace System.Windows
{
    public struct GridLength
    {
        public GridLength(double pixels) { Value = pixels; }
        public double Value { get; }
    }
}
