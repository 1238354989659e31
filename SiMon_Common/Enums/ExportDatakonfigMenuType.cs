/*
 * Export menu steps, numbered 0, 1 and 2 in declaration order: select columns, order columns,
 * export.
 */
namespace SiMon_Common.Enums;

public enum ExportDatakonfigMenuType
{
  SelectColumns = 0,
  OrderColumns,
  ExportKonfigs
}
