/*
 * Loads the XAML layout of the export property selection view and adds no behaviour in code.
 */
using System.Windows.Controls;

namespace PelroVan.WPF.Views;

/// <summary>
/// Interaktionslogik für ExportPropertySelectionView.xaml
/// </summary>
public partial class ExportPropertySelectionView : UserControl
{
    public ExportPropertySelectionView()
    {
        InitializeComponent();
    }
}
