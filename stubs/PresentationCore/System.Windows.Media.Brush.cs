// Part of the test-only PresentationCore stand-in: System.Windows.Media.Brush, the type of a call's hold-colour field.
namespace System.Windows.Media
{
    public abstract class Brush { }
}
