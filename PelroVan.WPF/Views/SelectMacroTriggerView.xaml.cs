using PelroVan.WPF.Controls.CustomDialogs;
using PelroVan.WPF.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Views;

/// <summary>
/// Lists the available macro triggers; picking one puts it into the trigger box, which Send
/// accepts.
/// </summary>
public partial class SelectMacroTriggerView : UserControl
{
    public SelectMacroTriggerView()
    {
        InitializeComponent();

        DataContext = new SelectMacroTriggerViewModel();
    }

    public SelectMacroTriggerViewModel ViewModel => (SelectMacroTriggerViewModel)DataContext;

    /// <summary>
    /// Gives the button that Enter presses the accented style and the keyboard focus.
    /// </summary>
    public void SetButtonFocus(SelectMacroTriggerDialogButtonFocus focus, Style accentedButtonStyle)
    {
        Button button = focus == SelectMacroTriggerDialogButtonFocus.Cancel ? Cancel_Button : Send_Button;
        button.Style = accentedButtonStyle;
        button.Focus();
    }

    private void Trigger_ListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (Trigger_ListView.SelectedItem is not string trigger) return;

        var command = ViewModel.SelectTriggerCommand;
        if (command.CanExecute(trigger)) command.Execute(trigger);
    }
}
