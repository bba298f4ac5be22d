// Part of the test-only PresentationCore stand-in: System.Windows.Media.MediaPlayer, the type of a recording panel's player field
// (loaded when the detail panel layouts are saved to the settings); nothing is played.
namespace System.Windows.Media
{
    public class MediaPlayer { }
}
