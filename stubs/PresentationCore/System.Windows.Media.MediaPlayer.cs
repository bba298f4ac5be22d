// Part of the test-only PresentationCore stand-in: System.Windows.Media.MediaPlayer, the recording panel's player. There is no
// sound device here: a file opened is only named as the source, nothing is played and the media events are not raised.
namespace System.Windows.Media
{
    public class MediaPlayer
    {
        public Uri Source { get; private set; }
        public TimeSpan Position => TimeSpan.Zero;
        public Duration NaturalDuration => new Duration(TimeSpan.Zero);
        public event EventHandler MediaOpened { add { } remove { } }
        public event EventHandler MediaEnded { add { } remove { } }
        public void Open(Uri source) => Source = source;
        public void Play() { }
        public void Close() => Source = null;
    }
}
