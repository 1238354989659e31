/*
 * Code-behind for the log detail view; the constructor only loads the XAML-defined content and
 * adds no behavior of its own.
 */
using PelroVan.WPF.ViewModels;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;

namespace PelroVan.WPF.Views
{
    /// <summary>
    /// Interaction logic for LocalHostLogDetailView.xaml
    /// </summary>
    public partial class LocalHostLogDetailView : UserControl
    {
        public LocalHostLogDetailView()
        {
            InitializeComponent();
        }
    }
}
