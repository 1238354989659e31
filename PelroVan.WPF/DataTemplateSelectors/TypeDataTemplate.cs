/*
 * Pairs a data type with the DataTemplate shown for it.
 */
using System.Windows;

namespace PelroVan.WPF.DataTemplateSelectors;
public class TypeDataTemplate
{
    public required Type Type { get; set; }
    public required DataTemplate Template { get; set; }
}
