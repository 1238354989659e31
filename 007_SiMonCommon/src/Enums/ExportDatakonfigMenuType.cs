namespace SiMon_Common.Enums;

/// <summary>
/// Only the first value is explicit. The later ones follow in order as 1 and 2.
/// </summary>
public enum ExportDatakonfigMenuType
{
  SelectingProperties = 0,
  OrderingProperties,
  ConfigureExport,
  // The names the export window and its view model use for the same three steps.
  ExportProperties = SelectingProperties,
  SelectColumns = SelectingProperties,
  ExportOrder = OrderingProperties,
  OrderColumns = OrderingProperties,
  ExportSettings = ConfigureExport,
  ExportKonfigs = ConfigureExport
}
