// Part of the test-only PresentationCore stand-in: System.Windows.Media.Animation.Animatable, the base of attached behaviours.
namespace System.Windows.Media.Animation
{
    public abstract class Animatable : Freezable { }
}
