// Stand-in for the Xceed Extended WPF Toolkit (Xceed.Wpf.Toolkit.WatermarkTextBox): a TextBox that shows its
// Watermark in grey while its text is empty.
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")]

namespace Xceed.Wpf.Toolkit
{
    public class WatermarkTextBox : TextBox
    {
        public static readonly DependencyProperty WatermarkProperty = DependencyProperty.Register(
            nameof(Watermark), typeof(object), typeof(WatermarkTextBox), new PropertyMetadata(null, (d, e) => ((WatermarkTextBox)d)._adorner?.InvalidateVisual()));

        private WatermarkAdorner _adorner;

        public WatermarkTextBox()
        {
            Loaded += (s, e) =>
            {
                var layer = AdornerLayer.GetAdornerLayer(this);
                if (layer == null || _adorner != null) return;
                _adorner = new WatermarkAdorner(this);
                layer.Add(_adorner);
            };
        }

        public object Watermark
        {
            get => GetValue(WatermarkProperty);
            set => SetValue(WatermarkProperty, value);
        }

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);
            _adorner?.InvalidateVisual();
        }

        private sealed class WatermarkAdorner : Adorner
        {
            private readonly WatermarkTextBox _box;

            public WatermarkAdorner(WatermarkTextBox box) : base(box)
            {
                _box = box;
                IsHitTestVisible = false;
            }

            protected override void OnRender(DrawingContext dc)
            {
                // Unlike Xceed, which by default hides the watermark while the box has focus and
                // presents it as content through WatermarkTemplate, this stub draws the
                // watermark's ToString text whenever the text is empty, even with focus.
                if (!string.IsNullOrEmpty(_box.Text) || _box.Watermark == null) return;
                var text = new FormattedText(_box.Watermark.ToString(), CultureInfo.CurrentUICulture, _box.FlowDirection,
                    new Typeface(_box.FontFamily, _box.FontStyle, _box.FontWeight, _box.FontStretch), _box.FontSize, Brushes.Gray,
                    VisualTreeHelper.GetDpi(_box).PixelsPerDip);
                dc.DrawText(text, new Point(_box.BorderThickness.Left + _box.Padding.Left + 2, (_box.ActualHeight - text.Height) / 2));
            }
        }
    }
}
