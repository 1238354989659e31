/*
 * The seven DataKonfig properties that can be chosen for an export.
 */
using System;

namespace PelroVan.WPF.Enums
{
    public enum ExportDatakonfigProperty
    {
        Description,
        SName,
        LastValue,
        LastValueUpdate,
        Unit,
        History,
        ValueType
    }
}
