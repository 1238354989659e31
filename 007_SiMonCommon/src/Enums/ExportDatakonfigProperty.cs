namespace SiMon_Common.Enums;

/// <summary>
/// Implicit values 0 to 6 follow declaration order.
/// </summary>
public enum ExportDatakonfigProperty
{
    Description,
    SName,
    LastValue,
    LastValueUpdate,
    Unit,
    History,
    ValueType,
    // The names the export view model uses.
    Name = SName,
    LastValueDate = LastValueUpdate
}
