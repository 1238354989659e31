using System.Windows.Controls;

namespace PelroVan.WPF.Controls;

/// <summary>
/// Interaction logic for FeatureNotSupportedControl.xaml
/// </summary>
public partial class FeatureNotSupportedControl : UserControl
{
    public FeatureNotSupportedControl()
    {
        // Loads the XAML content. This control has no other logic.
        InitializeComponent();
    }
}
