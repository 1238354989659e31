/*
 * Displays a host log bound to an injected HostLogControlViewModel; the close button's click
 * handler has an empty body.
 */
using PelroVan.WPF.ViewModels;
using System.Windows.Controls;

namespace PelroVan.WPF.Views;

/// <summary>
/// Interaktionslogik für HostLogView.xaml
/// </summary>
public partial class HostLogView : UserControl
{
    public HostLogView(HostLogControlViewModel vm)
    {
        InitializeComponent();

        DataContext = vm;
    }

    /// <summary>
    /// Throws if the data context is replaced by an object of another type.
    /// </summary>
    public HostLogControlViewModel ViewModel => (HostLogControlViewModel)DataContext;

    private void CloseButton_Click(object sender, System.Windows.RoutedEventArgs e)
    {
    }
}
