using System.Windows.Controls;

namespace PelroVan.WPF.Views;

/// <summary>
/// Interaktionslogik für ExportOrderView.xaml
/// </summary>
public partial class ExportOrderView : UserControl
{
    /// <summary>
    /// Sets no DataContext, so it inherits one from the hosting element.
    /// </summary>
    public ExportOrderView()
    {
        InitializeComponent();
    }
}
