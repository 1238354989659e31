namespace PelroVan.WPF.Login.Enums {
    /// <summary>
    /// Cancelled is the default value, so an unset result counts as a cancelled choice rather than
    /// online.
    /// </summary>
    public enum OnlineOrOfflineResult {
        /// <summary>
        /// The user cancelled selection
        /// </summary>
        Cancelled,
        /// <summary>
        /// Online connection was selected
        /// </summary>
        Online,
        /// <summary>
        /// Offline connection was selected
        /// </summary>
        Offline
    }

    /// <summary>
    /// Nothing is the default value, so an unset command triggers no menu action.
    /// </summary>
    public enum LoginMenuDirectCommand {
        Nothing,
        Back
    }
}
