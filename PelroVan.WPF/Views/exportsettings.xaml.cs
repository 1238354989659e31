/*
 * Loads the XAML layout for the export settings and adds no logic of its own in code.
 */
using Microsoft.Win32;
using PelroVan.WPF.Business;
using System.Windows.Controls;

namespace PelroVan.WPF.Views;

/// <summary>
/// Interaktionslogik für ExportSettings.xaml
/// </summary>
public partial class ExportSettings : UserControl
{
    public ExportSettings()
    {
        InitializeComponent();
    }
}
