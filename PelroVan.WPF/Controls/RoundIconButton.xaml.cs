using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaction logic for RoundIconButton.xaml
    /// </summary>
    public partial class RoundIconButton : Button
    {
        /// <summary>
        /// The button's look and content come from the XAML and the caller.
        /// </summary>
        public RoundIconButton()
        {
            InitializeComponent();
        }
    }
}
