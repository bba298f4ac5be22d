// Stand-in for MahApps.Metro (MahApps.Metro.Controls.TransitioningContentControl and TransitionType): a content
// control that slides or fades its content in when the content changes or ReloadTransition is called.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace MahApps.Metro.Controls
{
    public enum TransitionType
    {
        Default,
        LeftReplace,
        RightReplace
    }

    public class TransitioningContentControl : ContentControl
    {
        public static readonly DependencyProperty TransitionProperty = DependencyProperty.Register(
            nameof(Transition), typeof(TransitionType), typeof(TransitioningContentControl), new PropertyMetadata(TransitionType.Default));

        public TransitioningContentControl()
        {
            ClipToBounds = true;
        }

        public TransitionType Transition
        {
            get => (TransitionType)GetValue(TransitionProperty);
            set => SetValue(TransitionProperty, value);
        }

        protected override void OnContentChanged(object oldContent, object newContent)
        {
            base.OnContentChanged(oldContent, newContent);
            ReloadTransition();
        }

        // RightReplace brings the content in from the right, LeftReplace from the left; Default only fades it in.
        public void ReloadTransition()
        {
            if (VisualTreeHelper.GetChildrenCount(this) == 0 || !(VisualTreeHelper.GetChild(this, 0) is UIElement child)) return;
            var from = Transition == TransitionType.RightReplace ? ActualWidth : Transition == TransitionType.LeftReplace ? -ActualWidth : 0;
            var duration = new Duration(TimeSpan.FromMilliseconds(300));
            var move = new TranslateTransform();
            child.RenderTransform = move;
            move.BeginAnimation(TranslateTransform.XProperty, new DoubleAnimation(from, 0, duration) { EasingFunction = new CubicEase() });
            child.BeginAnimation(OpacityProperty, new DoubleAnimation(0, 1, duration));
        }
    }
}
