using System.Windows.Controls;

namespace PelroVan.WPF.Login.Views
{
    /// <summary>
    /// Interaction logic for LocalDBServiceView.xaml
    /// </summary>
    public partial class LocalDBServiceView : UserControl
    {
        /// <summary>
        /// Layout only; the panel has no code-behind logic.
        /// </summary>
        public LocalDBServiceView()
        {
            InitializeComponent();
        }
    }
}
