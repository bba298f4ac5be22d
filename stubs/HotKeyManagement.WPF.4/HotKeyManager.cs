// Stand-in for BondTech HotKeyManagement.WPF.4 (HotKeyManager): registers global hotkeys with Windows for one
// window and raises GlobalHotKeyPressed when one is pressed; raises LocalHotKeyPressed for local hotkeys pressed
// in that window. While Enabled is False the global ones are given back to Windows and nothing is raised.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;

namespace BondTech.HotKeyManagement.WPF._4
{
    public sealed class HotKeyManager : IDisposable
    {
        public enum CheckKey
        {
            Both,
            GlobalHotKey,
            LocalHotKey
        }

        private const int WM_HOTKEY = 0x0312;
        private const uint MOD_NOREPEAT = 0x4000;
        private readonly Dictionary<string, GlobalHotKey> _global = new Dictionary<string, GlobalHotKey>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, LocalHotKey> _local = new Dictionary<string, LocalHotKey>(StringComparer.OrdinalIgnoreCase);
        private readonly Window _window;
        private HwndSource _source;
        private bool _enabled = true;
        private int _nextId;

        public event GlobalHotKeyEventHandler GlobalHotKeyPressed;
        public event LocalHotKeyEventHandler LocalHotKeyPressed;

        public HotKeyManager(Window window)
        {
            _window = window;
            var handle = new WindowInteropHelper(window).Handle;
            if (handle != IntPtr.Zero) Hook(handle);
            else window.SourceInitialized += (s, e) => Hook(new WindowInteropHelper(window).Handle);
            window.PreviewKeyDown += OnPreviewKeyDown;
        }

        public bool Enabled
        {
            get => _enabled;
            set
            {
                if (_enabled == value) return;
                _enabled = value;
                foreach (var hk in _global.Values)
                    if (value) Register(hk); else Unregister(hk);
            }
        }

        // False when the name is taken, the combination is already in use here, or Windows refuses it.
        public bool AddGlobalHotKey(GlobalHotKey hotKey)
        {
            if (_global.ContainsKey(hotKey.Name) || InUse(hotKey)) return false;
            hotKey.Id = ++_nextId;
            if (!Register(hotKey)) return false;
            _global.Add(hotKey.Name, hotKey);
            return true;
        }

        public bool AddLocalHotKey(LocalHotKey hotKey)
        {
            if (_local.ContainsKey(hotKey.Name) || InUse(hotKey)) return false;
            _local.Add(hotKey.Name, hotKey);
            return true;
        }

        public bool RemoveHotKey(string name, CheckKey check)
        {
            var removed = false;
            if (check != CheckKey.LocalHotKey && _global.TryGetValue(name, out var g))
            {
                Unregister(g);
                removed = _global.Remove(name);
            }
            if (check != CheckKey.GlobalHotKey) removed |= _local.Remove(name);
            return removed;
        }

        // Reads a shortcut as HotKeyControl writes it ("Shift + Control + F3"); "Ctrl" and "Win" are read too.
        public static bool TryParseShortcut(string shortcut, out ModifierKeys modifier, out Key key)
        {
            modifier = ModifierKeys.None;
            key = Key.None;
            if (string.IsNullOrWhiteSpace(shortcut)) return false;
            var parts = shortcut.Split('+').Select(p => p.Trim()).ToArray();
            for (var i = 0; i < parts.Length - 1; i++)
            {
                switch (parts[i].ToLowerInvariant())
                {
                    case "shift": modifier |= ModifierKeys.Shift; break;
                    case "ctrl": case "control": modifier |= ModifierKeys.Control; break;
                    case "alt": modifier |= ModifierKeys.Alt; break;
                    case "win": case "windows": modifier |= ModifierKeys.Windows; break;
                    default: return false;
                }
            }
            return Enum.TryParse(parts[parts.Length - 1], true, out key) && key != Key.None;
        }

        internal static string FormatShortcut(ModifierKeys modifier, Key key)
        {
            var parts = new List<string>();
            if (modifier.HasFlag(ModifierKeys.Shift)) parts.Add("Shift");
            if (modifier.HasFlag(ModifierKeys.Control)) parts.Add("Control");
            if (modifier.HasFlag(ModifierKeys.Alt)) parts.Add("Alt");
            if (modifier.HasFlag(ModifierKeys.Windows)) parts.Add("Win");
            parts.Add(key.ToString());
            return string.Join(" + ", parts);
        }

        public void Dispose()
        {
            foreach (var hk in _global.Values) Unregister(hk);
            _global.Clear();
            _local.Clear();
            _window.PreviewKeyDown -= OnPreviewKeyDown;
            _source?.RemoveHook(WndProc);
        }

        private bool InUse(HotKey hotKey) =>
            _global.Values.Cast<HotKey>().Concat(_local.Values).Any(h => h.Key == hotKey.Key && h.Modifier == hotKey.Modifier);

        // Before the window has a handle the key is kept and registered once the handle exists.
        private bool Register(GlobalHotKey hotKey) =>
            _source == null || !_enabled || RegisterHotKey(_source.Handle, hotKey.Id, (uint)hotKey.Modifier | MOD_NOREPEAT, (uint)KeyInterop.VirtualKeyFromKey(hotKey.Key));

        private void Unregister(GlobalHotKey hotKey)
        {
            if (_source != null) UnregisterHotKey(_source.Handle, hotKey.Id);
        }

        private void Hook(IntPtr handle)
        {
            _source = HwndSource.FromHwnd(handle);
            _source.AddHook(WndProc);
            foreach (var hk in _global.Values) Register(hk);
        }

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg != WM_HOTKEY || !_enabled) return IntPtr.Zero;
            var hotKey = _global.Values.FirstOrDefault(h => h.Id == wParam.ToInt32());
            if (hotKey == null) return IntPtr.Zero;
            handled = true;
            GlobalHotKeyPressed?.Invoke(this, new GlobalHotKeyEventArgs(hotKey));
            return IntPtr.Zero;
        }

        private void OnPreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (!_enabled) return;
            var key = e.Key == Key.System ? e.SystemKey : e.Key;
            var hotKey = _local.Values.FirstOrDefault(h => h.Key == key && h.Modifier == Keyboard.Modifiers);
            if (hotKey == null) return;
            e.Handled = true;
            LocalHotKeyPressed?.Invoke(this, new LocalHotKeyEventArgs(hotKey));
        }

        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool RegisterHotKey(IntPtr hWnd, int id, uint fsModifiers, uint vk);

        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool UnregisterHotKey(IntPtr hWnd, int id);
    }
}
