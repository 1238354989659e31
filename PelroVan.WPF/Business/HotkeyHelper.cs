using System.Windows.Input;

namespace PelroVan.WPF.Business
{
    /// <summary>
    /// Reads the current state of the keys used as modifiers, left or right alike.
    /// </summary>
    public static class HotkeyHelper
    {
        public static bool AltPressed() => Keyboard.IsKeyDown(Key.LeftAlt) || Keyboard.IsKeyDown(Key.RightAlt);

        public static bool CtrlPressed() => Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl);

        public static bool EscPressed() => Keyboard.IsKeyDown(Key.Escape);

        public static bool ShiftPressed() => Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift);
    }
}
