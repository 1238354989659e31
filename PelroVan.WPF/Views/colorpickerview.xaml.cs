/*
 * Shows a colour picker backed by a ColorPickerViewModel that the control creates itself when it
 * is constructed.
 */
using System.Windows.Controls;

namespace PelroVan.WPF.Views
{
    /// <summary>
    /// Interaktionslogik für ColorPickerView.xaml
    /// </summary>
    public partial class ColorPickerView : UserControl
    {
        public ColorPickerView()
        {
            InitializeComponent();

            DataContext = new PelroVan.WPF.ViewModels.ColorPickerViewModel();
        }
    }
}
