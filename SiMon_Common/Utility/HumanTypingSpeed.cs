namespace SiMon_Common.Utility;

/// <summary>
/// How fast HumanUIWriter types, from a slow typist to nearly instant.
/// </summary>
public enum HumanTypingSpeed
{
    Slow,
    Medium,
    Fast,
    ExtraFast,
    AlmostInstant,
    HyperDriveSpeed
}
