namespace SiMon_Common.Enums;

/// <summary>
/// The keys a KeyboardKeyPressMessageAsync reports, the ones IKeyboardService can tell.
/// </summary>
public enum KeyboardKey
{
    Alt,
    Ctrl,
    Esc,
    Shift
}
