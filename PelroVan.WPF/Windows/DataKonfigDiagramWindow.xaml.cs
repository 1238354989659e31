#region Using Directives

using System.Collections.Generic;
using MahApps.Metro.Controls;
using SiMon_Classes;
using PelroVan.WPF.ViewModels;

#endregion

namespace PelroVan.WPF.Windows;

/// <summary>
/// Interaction logic for DataKonfigDiagramWindow.xaml
/// </summary>
public partial class DataKonfigDiagramWindow : MetroWindow
{
    #region Fields
    #endregion

    #region Constructor

    /// <summary>
    /// Leaves DataContext unset, so bindings have nothing to show until one is assigned.
    /// </summary>
    public DataKonfigDiagramWindow()
    {
        InitializeComponent();
    }

    public DataKonfigDiagramWindow(DataKonfigDiagramViewModel vm)
    {
        InitializeComponent();

        DataContext = vm;
    }

    public DataKonfigDiagramWindow(clsCacheBase cache, List<clsDataKonfig> dks, ILogger logger)
    {
        InitializeComponent();

        DataKonfigDiagramViewModel vm = new(cache, logger);
        // The list is filled before LoadPlot runs, so the plot is built after these configurations
        // are added.
        vm.DataKonfigs.AddRange(dks);
        vm.LoadPlot();

        DataContext = vm;
        // Stops the redraw timer and the value handlers of the live chart when the window closes.
        Closed += (_, _) => vm.CleanUp();
    }
    #endregion
}
