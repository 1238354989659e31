/*
 * The outcome of a dialog; Unknown is first, so it is the default.
 */
#nullable enable

namespace PelroVan.WPF
{
    public enum DialogResultType
    {
        Unknown,
        Accept,
        Cancel
    }
}
