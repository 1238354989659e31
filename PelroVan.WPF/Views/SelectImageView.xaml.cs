using PelroVan.WPF.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Views;

/// <summary>
/// Shows the cached and the package version of an image side by side, for the user to choose
/// one. The DataContext is a SelectImageViewModel set by the caller.
/// </summary>
public partial class SelectImageView : UserControl
{
    public SelectImageView()
    {
        InitializeComponent();
    }

    private async void Control_Loaded(object sender, RoutedEventArgs e)
    {
        if (DataContext is not SelectImageViewModel vm) return;

        await vm.LoadImageDataCommand.ExecuteAsync(null);
    }
}
