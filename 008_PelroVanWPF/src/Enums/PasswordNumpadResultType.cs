namespace PelroVan.WPF.Enums
{
    /// <summary>
    /// The outcome of the password numpad: a value was entered, no value was entered, or unknown.
    /// </summary>
    public enum PasswordNumpadResultType
    {
        unknown,
        value,
        novalue
    }
}
