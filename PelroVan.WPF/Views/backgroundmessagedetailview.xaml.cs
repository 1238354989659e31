/*
 * Hosts the detail view for a background message and uses the view model passed in by the caller
 * as its data context.
 */
using PelroVan.WPF.ViewModels;

namespace PelroVan.WPF.Views;

/// <summary>
/// Interaktionslogik für BackgroundMessageDetailView.xaml
/// </summary>
public partial class BackgroundMessageDetailView : System.Windows.Controls.UserControl
{
    public BackgroundMessageDetailView(BackgroundMessageDetailViewModel vm)
    {
        InitializeComponent();

        DataContext = vm;
    }
}
