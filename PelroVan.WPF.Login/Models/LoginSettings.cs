namespace PelroVan.WPF.Login.Models
{
    /// <summary>
    /// The login settings of the settings page; the property names are the keys under which the
    /// local storage keeps them.
    /// </summary>
    public class LoginSettings
    {
        public int TimeoutLoginAttempt { get; set; }
        public bool ForceRouterConnection { get; set; }
    }
}
