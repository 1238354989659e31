/*
 * The three stages of the DataKonfig export menu, in the order they are declared.
 */
namespace PelroVan.WPF.Enums
{
    public enum ExportDatakonfigMenuType
    {
        SelectingProperties,
        OrderingProperties,
        ConfigureExport
    }
}
