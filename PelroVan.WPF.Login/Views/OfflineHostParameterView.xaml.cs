/*
 * Code-behind for the offline host parameter view; it only loads its XAML.
 */
using System.Windows.Controls;

namespace PelroVan.WPF.Login.Views;

public partial class OfflineHostParameterView : UserControl
{
    public OfflineHostParameterView()
    {
        InitializeComponent();
    }
}
