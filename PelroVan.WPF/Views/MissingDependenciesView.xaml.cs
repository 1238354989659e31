using PelroVan.WPF.ViewModels;
using System.Windows.Controls;

namespace PelroVan.WPF.Views;

/// <summary>
/// Lists missing packages and versions; MissingDependenciesWindow loads them into its view model.
/// </summary>
public partial class MissingDependenciesView : UserControl
{
    public MissingDependenciesView()
    {
        InitializeComponent();

        DataContext = new MissingDependenciesViewModel();
    }
}
