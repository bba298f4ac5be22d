// Part of the test-only WindowsBase stand-in: the keys and modifiers the program and its shortcut settings name,
// numbered as the program was compiled against, and their Windows virtual-key codes.
namespace System.Windows.Input
{
    /// <summary>
    /// WPF's Key enum has far more members; this stub defines only those listed here, so no other
    /// key can be named.
    /// </summary>
    public enum Key
    {
        None = 0, Back = 2, Tab = 3, Enter = 6, Escape = 13, Delete = 32,
        D0 = 34, D1, D2, D3, D4, D5, D6, D7, D8, D9,
        A = 44, B, C, D, E, F, G, H, I, J, K, L, M, N, O, P, Q, R, S, T, U, V, W, X, Y, Z,
        LWin = 70, RWin = 71,
        F1 = 90, F2, F3, F4, F5, F6, F7, F8, F9, F10, F11, F12, F13, F14, F15, F16, F17, F18, F19, F20, F21, F22, F23, F24,
        LeftShift = 116, RightShift, LeftCtrl, RightCtrl, LeftAlt, RightAlt,
        System = 156,
    }

    [Flags]
    public enum ModifierKeys { None = 0, Alt = 1, Control = 2, Shift = 4, Windows = 8 }

    public static class KeyInterop
    {
        public static int VirtualKeyFromKey(Key key)
        {
            if (key >= Key.D0 && key <= Key.D9) return 0x30 + (key - Key.D0);
            if (key >= Key.A && key <= Key.Z) return 0x41 + (key - Key.A);
            if (key >= Key.F1 && key <= Key.F24) return 0x70 + (key - Key.F1);
            if (key >= Key.LeftShift && key <= Key.RightAlt) return 0xA0 + (key - Key.LeftShift);
            switch (key)
            {
                case Key.Back: return 0x08;
                case Key.Tab: return 0x09;
                case Key.Enter: return 0x0D;
                case Key.Escape: return 0x1B;
                case Key.Delete: return 0x2E;
                case Key.LWin: return 0x5B;
                case Key.RWin: return 0x5C;
                default: return 0;
            }
        }
    }
}
