using System.Windows.Input;

namespace PelroVan.WPF.Login.Extensions;

public static class KeyEventArgsExtensions
{
    /// <summary>
    /// True while either Ctrl key is held down for this key event.
    /// </summary>
    public static bool CtrlPressed(this KeyEventArgs e) => (e.KeyboardDevice.Modifiers & ModifierKeys.Control) != 0;
}
