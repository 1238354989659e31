/*
 * Tells whether a DataKonfig edit creates a new entry or updates an existing one.
 */
namespace SiMon_Common.Enums;

public enum DataKonfigEditMode
{
   Create = 0,
   Update = 1
}
