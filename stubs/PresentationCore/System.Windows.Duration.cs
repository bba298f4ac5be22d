// Part of the test-only PresentationCore stand-in: System.Windows.Duration, a time span (the recording length).
namespace System.Windows
{
    public struct Duration
    {
        public Duration(TimeSpan timeSpan) { TimeSpan = timeSpan; }
        public TimeSpan TimeSpan { get; }
    }
}
