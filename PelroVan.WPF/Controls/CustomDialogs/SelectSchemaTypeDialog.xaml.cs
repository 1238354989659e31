/*
 * Offers one tile for each of three XamlType values and leaves every decision to
 * SelectSchemaTypeViewModel. A click on a tile selects its type through the view model's command.
 * Hovering over a tile shows that type's description, and leaving the tile clears it. The view
 * model's accept and cancel events are re-raised with the dialog as sender.
 */
using MahApps.Metro.Controls.Dialogs;
using PelroVan.WPF.ViewModels;
using SiMon_Classes;
using SiMon_Common.ReturnValues;
using System.Windows;
using System.Windows.Input;

namespace PelroVan.WPF.Controls.CustomDialogs
{
    /// <summary>
    /// Asks for the name and the type of a new schema: one tile per type, and a click on a tile
    /// accepts. The choice comes back through InputAccepted.
    /// </summary>
    public partial class SelectSchemaTypeDialog : CustomDialog
    {
        private readonly SelectSchemaTypeViewModel _ViewModel = new();

        public SelectSchemaTypeDialog()
        {
            InitializeComponent();
            Title = "Select schema type";
            DataContext = _ViewModel;
            // The tiles are generated from this array, so its order is the order on screen and
            // each tile's DataContext is its XamlType.
            Tiles_ItemsControl.ItemsSource = new[] { XamlType.Default, XamlType.Xamarin, XamlType.Avalonia };

            _ViewModel.InputAccepted += (_, e) => InputAccepted?.Invoke(this, e);
            _ViewModel.InputCancelled += (_, e) => InputCancelled?.Invoke(this, e);
        }

        public event EventHandler<NameAndXamlType> InputAccepted;

        public event EventHandler InputCancelled;

        private void Tile_Click(object sender, RoutedEventArgs e)
        {
            // A sender whose DataContext is not a XamlType fails the pattern, and the click does
            // nothing.
            if (sender is FrameworkElement { DataContext: XamlType type }) _ViewModel.SelectTypeCommand.Execute(type);
        }

        private void Tile_MouseEnter(object sender, MouseEventArgs e)
        {
            if (sender is FrameworkElement { DataContext: XamlType type }) _ViewModel.ShowTileDescriptionCommand.Execute(type);
        }

        private void Tile_MouseLeave(object sender, MouseEventArgs e)
        {
            _ViewModel.ClearTileDescriptionCommand.Execute(null);
        }
    }
}
