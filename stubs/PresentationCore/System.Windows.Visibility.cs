// Part of the test-only PresentationCore stand-in: System.Windows.Visibility, what the keypad's converters return.
namespace System.Windows
{
    public enum Visibility { Visible, Hidden, Collapsed }
}
