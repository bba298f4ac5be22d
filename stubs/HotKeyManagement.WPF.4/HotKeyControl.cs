// Stand-in for BondTech HotKeyManagement.WPF.4 (HotKeyControl): a text box that records the key combination
// pressed in it as text ("Shift + Control + F3") after raising HotKeyIsSet, whose handler may cancel it.
// Backspace or Delete alone clears it; Tab and Shift+Tab still move the focus.
using System.Windows.Controls;
using System.Windows.Input;

namespace BondTech.HotKeyManagement.WPF._4
{
    public class HotKeyControl : TextBox
    {
        public event HotKeyIsSetEventHandler HotKeyIsSet;

        public HotKeyControl()
        {
            IsReadOnly = true;
            IsUndoEnabled = false;
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            var key = e.Key == Key.System ? e.SystemKey : e.Key;
            var modifier = Keyboard.Modifiers;
            if (key == Key.Tab && (modifier == ModifierKeys.None || modifier == ModifierKeys.Shift))
            {
                base.OnPreviewKeyDown(e);
                return;
            }
            e.Handled = true;
            switch (key)
            {
                case Key.LeftShift: case Key.RightShift: case Key.LeftCtrl: case Key.RightCtrl:
                case Key.LeftAlt: case Key.RightAlt: case Key.LWin: case Key.RWin:
                    return;
            }
            if (modifier == ModifierKeys.None && (key == Key.Back || key == Key.Delete))
            {
                Text = string.Empty;
                return;
            }
            var args = new HotKeyIsSetEventArgs(HotKeyManager.FormatShortcut(modifier, key), modifier, key);
            HotKeyIsSet?.Invoke(this, args);
            if (!args.Cancel) Text = args.Shortcut;
        }
    }
}
