/*
 * A button with no code of its own beyond loading its XAML part in the constructor.
 */
using System.Windows.Controls;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaktionslogik für SquaredCloseButton.xaml
    /// </summary>
    public partial class SquaredCloseButton : Button
    {
        public SquaredCloseButton()
        {
            InitializeComponent();
        }
    }
}
