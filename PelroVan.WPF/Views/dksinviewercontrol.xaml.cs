/*
 * Declares a user control whose constructor and its load, unload and change handlers have empty
 * bodies, so it sets no data context and subscribes to nothing.
 */
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Views;

/// <summary>
/// Interaktionslogik für DKsInViewerControl.xaml
/// </summary>
public partial class DKsInViewerControl : UserControl
{
    public DKsInViewerControl()
    {
    }

    private void Control_Loaded(object sender, RoutedEventArgs e)
    {
    }

    private void Control_Unloaded(object sender, RoutedEventArgs e)
    {
    }

    private void ViewModel_PropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
    }

    private void Viewmodel_CollectionChanged(object? sender, EventArgs e)
    {
    }
}
