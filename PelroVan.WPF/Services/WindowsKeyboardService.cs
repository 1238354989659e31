/*
 * Forwards modifier and Escape key state queries to HotkeyHelper.
 */
using SiMon_Common.Interfaces.Services;
using PelroVan.WPF.Business;

namespace PelroVan.WPF.Services;

public class WindowsKeyboardService : IKeyboardService
{
    public bool AltPressed() => HotkeyHelper.AltPressed();

    public bool CtrlPressed() => HotkeyHelper.CtrlPressed();

    public bool EscPressed() => HotkeyHelper.EscPressed();

    public bool ShiftPressed() => HotkeyHelper.ShiftPressed();
}
