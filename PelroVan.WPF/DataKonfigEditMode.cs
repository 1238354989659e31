/*
 * The two edit modes, Create and Update, for a DataKonfig.
 */
#nullable enable

namespace PelroVan.WPF
{
    public enum DataKonfigEditMode
    {
        Create,
        Update
    }
}
