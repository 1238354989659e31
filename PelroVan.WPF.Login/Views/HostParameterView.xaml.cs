/*
 * Code-behind for HostParameterView that only loads its XAML-defined layout, with no further
 * logic.
 */
using System.Windows.Controls;

namespace PelroVan.WPF.Login.Views
{
    /// <summary>
    /// Interaktionslogik für HostParameterView.xaml
    /// </summary>
    public partial class HostParameterView : UserControl
    {
        public HostParameterView()
        {
            InitializeComponent();
        }
    }
}
