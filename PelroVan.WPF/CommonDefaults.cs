using SiMon_Classes;

namespace PelroVan.WPF
{
    /// <summary>
    /// General Constants. Set your preferences here, and compile them into the binary.
    /// </summary>
    public static class CommonDefaults
    {
        /// <summary>
        /// Timeout in seconds waiting for login response.
        /// </summary>
        public const int TimeoutLoginAttempt = 10;

        /// <summary>
        /// Timeout in seconds waiting for fetching connection response after login.
        /// </summary>
        public const int TimeoutFetchingInitData = 60;

        /// <summary>
        /// ShowLastXLogins specifies how many logins per host profile should be shown in the UI dropdown.
        /// </summary>
        public const int ShowLastXLogins = 5;

        /// <summary>
        /// Default bag name used to logically group and manage host configurations within the app.
        /// </summary>
        public const string DefaultProfileBagName = "Default";

        /// <summary>
        /// The localisation to use for the application UI.
        /// </summary>
        public const LocalisationType Localisation = LocalisationType.English;

        /// <summary>
        /// When this is <c>true</c> the app will force the UI to say that it's connected to SiMonAppRouter.
        /// <br />
        /// For speed and experimentation's sake. This property is also supposed to not be used in release code.
        /// </summary>
        public const bool ForceRouterConnection = false;

        /// <summary>
        /// Setting this to <c>true</c> will also show animations of dialogs being shown.
        /// <br />
        /// This might cause problems where a user wants to press a button while the dialog is shown, and does not expect a 500ms animation to run first.
        /// </summary>
        public const bool ShowDialogAnimations = false;

        //MetaGen entry deletion
        /// <summary>
        /// Dialog ID used when showing a confirmation dialog for MetaGen entry deletion.
        /// </summary>
        public const string MetaGenEntryDeletionDialogID = "metagen_remove_entries_confirmation";

        /// <summary>
        /// When set to <c>true</c>, the confirmation dialog for deleting a MetaGen will not be shown.
        /// </summary>
        public const bool HideMetaGenDeletionConfirmation = false;

        //Reload host
        /// <summary>
        /// Dialog ID used when showing a confirmation dialog for reloading a host profile.
        /// </summary>
        public const string ReloadHostConfirmationDialogID = "reload_host_confirmation";

        /// <summary>
        /// When set to <c>true</c>, the confirmation dialog for reloading a host profile will not be shown.
        /// </summary>
        public const bool HideReloadHostConfirmation = false;
    }
}
