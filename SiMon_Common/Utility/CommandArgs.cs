/*
 * Menu arguments that carry an optional command parameter and a shortcut text; each static member
 * builds a new instance.
 */
namespace SiMon_Common.Utility;

public class CommandArgs : MenuArgs
{
    public CommandArgs() { }

    public static CommandArgs Default => new CommandArgs();

    public object? CommandParameter { get; set; }

    public string Shortcut { get; set; } = string.Empty;

    /// <summary>
    /// Only CommandParameter is set; Shortcut stays empty.
    /// </summary>
    public static CommandArgs WithCommandParameter(object parameterValue) => new CommandArgs { CommandParameter = parameterValue };

    public static CommandArgs WithShortcut(string shortcutDescription) => new CommandArgs { Shortcut = shortcutDescription };
}
