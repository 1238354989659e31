/*
 * Observable options for the login views. The source generator turns each underscored field into a
 * property that raises change notifications.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;

namespace PelroVan.WPF.Login.Models
{
    public partial class LoginOptions : ObservableObject
    {
        [ObservableProperty]
        private bool _HandleLocalisation;

        [ObservableProperty]
        private bool _CanNavigateBack;

        [ObservableProperty]
        private ThemeBase _Theme;
    }
}
