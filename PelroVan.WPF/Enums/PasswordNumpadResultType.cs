namespace PelroVan.WPF.Enums
{
    /// <summary>
    /// What a key of the password numpad gave: nothing, a digit, or a command to run.
    /// </summary>
    public enum PasswordNumpadResultType
    {
        None,
        Number,
        Command
    }
}
