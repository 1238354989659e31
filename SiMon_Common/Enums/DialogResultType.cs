/*
 * Outcome of a dialog, with Unknown as the zero value an unset field holds.
 */
namespace SiMon_Common.Enums;

public enum DialogResultType
{
  Unknown = 0,
  Accept = 1,
  Cancel = 2
}
