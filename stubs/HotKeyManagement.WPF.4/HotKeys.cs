// Stand-in for BondTech HotKeyManagement.WPF.4 (GlobalHotKey, LocalHotKey and the event arguments and handlers
// that HotKeyManager and HotKeyControl raise): a named key combination and what a press or an entry of one carries.
using System;
using System.Windows.Input;

namespace BondTech.HotKeyManagement.WPF._4
{
    public abstract class HotKey
    {
        protected HotKey(string name, ModifierKeys modifier, Key key)
        {
            Name = name;
            Modifier = modifier;
            Key = key;
        }

        public string Name { get; }
        public ModifierKeys Modifier { get; }
        public Key Key { get; }
    }

    // Registered with Windows: pressed anywhere on the desktop.
    public class GlobalHotKey : HotKey
    {
        public GlobalHotKey(string name, ModifierKeys modifier, Key key) : base(name, modifier, key) { }

        internal int Id;
    }

    // Pressed while the manager's window has the keyboard.
    public class LocalHotKey : HotKey
    {
        public LocalHotKey(string name, ModifierKeys modifier, Key key) : base(name, modifier, key) { }
    }

    public class GlobalHotKeyEventArgs : EventArgs
    {
        public GlobalHotKeyEventArgs(GlobalHotKey hotKey) { HotKey = hotKey; }
        public GlobalHotKey HotKey { get; }
    }

    public class LocalHotKeyEventArgs : EventArgs
    {
        public LocalHotKeyEventArgs(LocalHotKey hotKey) { HotKey = hotKey; }
        public LocalHotKey HotKey { get; }
    }

    // Shortcut is the combination's text as the control shows it, e.g. "Shift + Control + F3".
    // Setting Cancel makes the control keep its previous text.
    public class HotKeyIsSetEventArgs : EventArgs
    {
        public HotKeyIsSetEventArgs(string shortcut, ModifierKeys modifier, Key key)
        {
            Shortcut = shortcut;
            Modifier = modifier;
            Key = key;
        }

        public string Shortcut { get; }
        public ModifierKeys Modifier { get; }
        public Key Key { get; }
        public bool Cancel { get; set; }
    }

    public delegate void GlobalHotKeyEventHandler(object sender, GlobalHotKeyEventArgs e);
    public delegate void LocalHotKeyEventHandler(object sender, LocalHotKeyEventArgs e);
    public delegate void HotKeyIsSetEventHandler(object sender, HotKeyIsSetEventArgs e);
}
