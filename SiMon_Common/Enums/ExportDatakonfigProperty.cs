/*
 * Names the Datakonfig properties an export can refer to, valued implicitly from 0 in declaration
 * order.
 */
namespace SiMon_Common.Enums;

public enum ExportDatakonfigProperty
{
    Description,
    Name,
    LastValue,
    LastValueDate,
    Unit,
    History,
    ValueType
}
