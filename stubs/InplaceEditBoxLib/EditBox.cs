// Stand-in for InplaceEditBoxLib (Views.EditBox): shows its Text, and when its EditInPlaceViewModel asks for edit
// mode it swaps to a text box; Enter or leaving the box keeps the new text, Escape drops it.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Threading;
using InplaceEditBoxLib.Events;
using InplaceEditBoxLib.ViewModels;

namespace InplaceEditBoxLib.Views
{
    /// <summary>
    /// Unlike the library's EditBox, which has properties such as InvalidInputCharacters and
    /// MaxLength to check what is typed, this stub checks nothing and keeps any text entered.
    /// </summary>
    public class EditBox : ContentControl
    {
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register(
            nameof(Text), typeof(string), typeof(EditBox), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        private readonly TextBlock _display = new TextBlock { VerticalAlignment = VerticalAlignment.Center, TextTrimming = TextTrimming.CharacterEllipsis };
        private readonly TextBox _editor = new TextBox { Visibility = Visibility.Collapsed };
        private EditInPlaceViewModel _viewModel;

        public EditBox()
        {
            _display.SetBinding(TextBlock.TextProperty, new Binding(nameof(Text)) { Source = this });
            var grid = new Grid();
            grid.Children.Add(_display);
            grid.Children.Add(_editor);
            Content = grid;
            _editor.KeyDown += (s, e) =>
            {
                if (e.Key == Key.Enter) EndEdit(true);
                else if (e.Key == Key.Escape) EndEdit(false);
                else return;
                e.Handled = true;
            };
            _editor.LostKeyboardFocus += (s, e) => EndEdit(true);
            DataContextChanged += (s, e) => Listen(e.NewValue as EditInPlaceViewModel);
            Loaded += (s, e) => Listen(DataContext as EditInPlaceViewModel);
            Unloaded += (s, e) => Listen(null);
        }

        public string Text
        {
            get => (string)GetValue(TextProperty);
            set => SetValue(TextProperty, value);
        }

        private void Listen(EditInPlaceViewModel viewModel)
        {
            if (_viewModel != null) _viewModel.EditRequested -= OnEditRequested;
            _viewModel = viewModel;
            if (_viewModel != null) _viewModel.EditRequested += OnEditRequested;
        }

        private bool OnEditRequested(RequestEditEvent request)
        {
            if (request != RequestEditEvent.StartEditMode || !IsLoaded) return false;
            _editor.Text = Text;
            _display.Visibility = Visibility.Collapsed;
            _editor.Visibility = Visibility.Visible;
            Dispatcher.BeginInvoke(DispatcherPriority.Input, new Action(() => { _editor.Focus(); _editor.SelectAll(); }));
            return true;
        }

        private void EndEdit(bool keep)
        {
            if (_editor.Visibility != Visibility.Visible) return;
            _editor.Visibility = Visibility.Collapsed;
            _display.Visibility = Visibility.Visible;
            if (keep && _editor.Text != Text) Text = _editor.Text;
        }
    }
}
