/*
 * Shows host log messages and lets the user copy the selected ones as text, either from a menu
 * item or with Ctrl+C in the list.
 */
using SiMon_Classes;
using PelroVan.WPF.Business;
using PelroVan.WPF.Extensions;
using PelroVan.WPF.ViewModels;
using System.Collections;
using System.ComponentModel;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.Views;

/// <summary>
/// Interaktionslogik für HostConfigLogView.xaml
/// </summary>
public partial class HostConfigLogView : UserControl
{
    public HostConfigLogView()
    {
        InitializeComponent();
    }

    private void Control_Loaded(object sender, RoutedEventArgs e)
    {
        if (DataContext is not HostLogControlViewModel viewmodel) return;

        // Subscribing on Loaded and unsubscribing on Unloaded keeps the pair balanced. A control
        // that is loaded again gets no second handler, and the view model no longer holds a
        // reference to an unloaded control.
        viewmodel.PropertyChanged += ViewModel_PropertyChanged;
    }

    private void Control_Unloaded(object sender, RoutedEventArgs e)
    {
        if (DataContext is not HostLogControlViewModel viewmodel) return;

        viewmodel.PropertyChanged -= ViewModel_PropertyChanged;
    }

    private void ViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        if (sender is not HostLogControlViewModel viewmodel) return;
    }

    private void MenuItem_Click(object sender, RoutedEventArgs e)
    {
        CopySelectionToClipboard();
    }

    private void Items_ListView_KeyDown(object sender, KeyEventArgs e)
    {
        if (e.Key != Key.C || !HotkeyHelper.CtrlPressed()) return;

        CopySelectionToClipboard();
    }

    private void CopySelectionToClipboard()
    {
        if (Items_ListView.SelectedItems is not IList selectedItems) return;

        var sb = new StringBuilder();
        // Writes the text of each selected message on its own line, in the order the list's
        // SelectedItems holds them. With nothing selected, the builder stays empty.
        foreach (clsHostLogMessage message in selectedItems)
        {
            sb.AppendLine(message.Message);
        }

        sb.ToClipboard();
    }
}
