/*
 * Displays current-culture information from an injected view model and passes any clean-up request
 * on to that view model.
 */
using PelroVan.WPF.ViewModels;
using SiMon_Classes;
using System.Windows.Controls;

namespace PelroVan.WPF.Views;

/// <summary>
/// Interaktionslogik für CurrentCultureView.xaml
/// </summary>
public partial class CurrentCultureView : UserControl, ICleanUp
{
	public CurrentCultureViewModel ViewModel => (CurrentCultureViewModel)DataContext;

    public CurrentCultureView(CurrentCultureViewModel vm)
	{
		InitializeComponent();

		DataContext = vm;
    }

    public void CleanUp()
    {
        ViewModel.CleanUp();
    }
}
