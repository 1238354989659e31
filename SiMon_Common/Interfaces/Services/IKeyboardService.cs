namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Tells which modifier keys are held, without a dependency on a UI framework.
/// </summary>
public interface IKeyboardService
{
    bool AltPressed();
    bool CtrlPressed();
    bool EscPressed();
    bool ShiftPressed();
}
