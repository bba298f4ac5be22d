// Stand-in for MahApps.Metro (MahApps.Metro.Controls.MetroWindow): a window that draws its own title bar
// with the title (placed by TitleAlignment) and the left and right window commands.
using System.Collections;
using System.Windows;
using System.Windows.Input;

namespace MahApps.Metro.Controls
{
    /// <summary>
    /// This stub has none of MahApps' other MetroWindow properties, such as ShowTitleBar,
    /// ShowCloseButton or Flyouts, so markup that sets them will not load against it.
    /// </summary>
    public class MetroWindow : Window
    {
        public static readonly DependencyProperty TitleAlignmentProperty = DependencyProperty.Register(
            nameof(TitleAlignment), typeof(HorizontalAlignment), typeof(MetroWindow), new PropertyMetadata(HorizontalAlignment.Left));
        public static readonly DependencyProperty LeftWindowCommandsProperty = DependencyProperty.Register(
            nameof(LeftWindowCommands), typeof(WindowCommands), typeof(MetroWindow), new PropertyMetadata(null, OnCommandsChanged));
        public static readonly DependencyProperty RightWindowCommandsProperty = DependencyProperty.Register(
            nameof(RightWindowCommands), typeof(WindowCommands), typeof(MetroWindow), new PropertyMetadata(null, OnCommandsChanged));

        static MetroWindow()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MetroWindow), new FrameworkPropertyMetadata(typeof(MetroWindow)));
        }

        public MetroWindow()
        {
            CommandBindings.Add(new CommandBinding(SystemCommands.CloseWindowCommand, (s, e) => SystemCommands.CloseWindow(this)));
            CommandBindings.Add(new CommandBinding(SystemCommands.MinimizeWindowCommand, (s, e) => SystemCommands.MinimizeWindow(this)));
            CommandBindings.Add(new CommandBinding(SystemCommands.MaximizeWindowCommand, (s, e) =>
            {
                if (WindowState == WindowState.Maximized) SystemCommands.RestoreWindow(this); else SystemCommands.MaximizeWindow(this);
            }));
        }

        public HorizontalAlignment TitleAlignment
        {
            get => (HorizontalAlignment)GetValue(TitleAlignmentProperty);
            set => SetValue(TitleAlignmentProperty, value);
        }

        public WindowCommands LeftWindowCommands
        {
            get => (WindowCommands)GetValue(LeftWindowCommandsProperty);
            set => SetValue(LeftWindowCommandsProperty, value);
        }

        public WindowCommands RightWindowCommands
        {
            get => (WindowCommands)GetValue(RightWindowCommandsProperty);
            set => SetValue(RightWindowCommandsProperty, value);
        }

        // The commands are logical children of the window, so they inherit its DataContext and find its names.
        private static void OnCommandsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var w = (MetroWindow)d;
            if (e.OldValue != null) w.RemoveLogicalChild(e.OldValue);
            if (e.NewValue != null) w.AddLogicalChild(e.NewValue);
        }

        protected override IEnumerator LogicalChildren
        {
            get
            {
                var list = new ArrayList();
                var b = base.LogicalChildren;
                while (b != null && b.MoveNext()) list.Add(b.Current);
                if (LeftWindowCommands != null) list.Add(LeftWindowCommands);
                if (RightWindowCommands != null) list.Add(RightWindowCommands);
                return list.GetEnumerator();
            }
        }
    }
}
