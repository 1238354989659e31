namespace PelroVan.WPF.Controls.CustomDialogs
{
    /// <summary>
    /// The button of the SelectMacroTriggerDialog that Enter presses.
    /// </summary>
    public enum SelectMacroTriggerDialogButtonFocus
    {
        Send,
        Cancel
    }
}
