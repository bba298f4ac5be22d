// Stand-in for the WindowsInput (InputSimulator) library: keyboard input is a device, so keystrokes are taken and not sent anywhere.
namespace WindowsInput.Native
{
    public enum VirtualKeyCode
    {
        CONTROL = 0x11,
        VK_0 = 0x30
    }
}

namespace WindowsInput
{
    using WindowsInput.Native;

    public interface IKeyboardSimulator
    {
        IKeyboardSimulator ModifiedKeyStroke(VirtualKeyCode modifierKeyCode, VirtualKeyCode keyCode);
    }

    public class InputSimulator
    {
        public IKeyboardSimulator Keyboard { get; } = new KeyboardSimulator();

        private sealed class KeyboardSimulator : IKeyboardSimulator
        {
            public IKeyboardSimulator ModifiedKeyStroke(VirtualKeyCode modifierKeyCode, VirtualKeyCode keyCode) => this;
        }
    }
}
