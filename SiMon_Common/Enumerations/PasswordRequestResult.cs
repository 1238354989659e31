namespace SiMon_Common.Enumerations;

/// <summary>
/// How a password request ended; Undermined until the dialog has answered.
/// </summary>
public enum PasswordRequestResult
{
    Undermined,
    Successful,
    Cancelled,
    Invalid
}
