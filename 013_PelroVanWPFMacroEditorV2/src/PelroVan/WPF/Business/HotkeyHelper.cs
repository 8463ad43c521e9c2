/*
 * Reads the live keyboard state at the moment of the call, so each helper reports whether the left
 * or right Ctrl, Shift or Alt key is held now, not when some earlier event fired.
 */
using System.Windows.Input;

namespace PelroVan.WPF.Business
{
    /// <summary>
    /// State of the modifier keys (either side)
    /// </summary>
    public static class HotkeyHelper
    {
        public static bool CtrlPressed() => Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl);

        public static bool ShiftPressed() => Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift);

        public static bool AltPressed() => Keyboard.IsKeyDown(Key.LeftAlt) || Keyboard.IsKeyDown(Key.RightAlt);
    }
}
