// Stand-in for MahApps.Metro (MahApps.Metro.Controls.WindowCommands): a row of controls for a MetroWindow's
// title bar, with a separator after each item; ShowLastSeparator says whether the last one has one too.
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;

namespace MahApps.Metro.Controls
{
    public class WindowCommands : ItemsControl
    {
        public static readonly DependencyProperty ShowLastSeparatorProperty = DependencyProperty.Register(
            nameof(ShowLastSeparator), typeof(bool), typeof(WindowCommands),
            new PropertyMetadata(true, (d, e) => ((WindowCommands)d).UpdateSeparators()));

        static WindowCommands()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(WindowCommands), new FrameworkPropertyMetadata(typeof(WindowCommands)));
        }

        public bool ShowLastSeparator
        {
            get => (bool)GetValue(ShowLastSeparatorProperty);
            set => SetValue(ShowLastSeparatorProperty, value);
        }

        protected override DependencyObject GetContainerForItemOverride() => new WindowCommandsItem();

        protected override bool IsItemItsOwnContainerOverride(object item) => item is WindowCommandsItem;

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            UpdateSeparators();
        }

        protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnItemsChanged(e);
            UpdateSeparators();
        }

        /// <summary>
        /// Only ShowLastSeparator is modelled here, while MahApps also has ShowSeparators, which
        /// this stub lacks, so every container's separator shows except the last one's when
        /// ShowLastSeparator is false.
        /// </summary>
        private void UpdateSeparators()
        {
            for (var i = 0; i < Items.Count; i++)
                if (ItemContainerGenerator.ContainerFromIndex(i) is WindowCommandsItem c)
                    c.IsSeparatorVisible = ShowLastSeparator || i < Items.Count - 1;
        }
    }

    internal class WindowCommandsItem : ContentControl
    {
        public static readonly DependencyProperty IsSeparatorVisibleProperty = DependencyProperty.Register(
            nameof(IsSeparatorVisible), typeof(bool), typeof(WindowCommandsItem), new PropertyMetadata(true));

        static WindowCommandsItem()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(WindowCommandsItem), new FrameworkPropertyMetadata(typeof(WindowCommandsItem)));
        }

        public bool IsSeparatorVisible
        {
            get => (bool)GetValue(IsSeparatorVisibleProperty);
            set => SetValue(IsSeparatorVisibleProperty, value);
        }
    }
}
