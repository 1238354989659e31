/*
 * Backs a dialog for choosing a schema type. The view binds to commands that either pick a
 * XamlType and confirm at once, or confirm or cancel on their own. Each outcome is reported
 * through an event rather than a return value: accepting packs the bound SelectedName and
 * SelectedType into a NameAndXamlType for InputAccepted, and cancelling raises InputCancelled.
 * ShowTileDescriptionCommand fills TileDescription from a fixed lookup, and
 * ClearTileDescriptionCommand resets it to an empty string.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.ReturnValues;
using System;
using System.Collections.Generic;
using System.Windows.Input;

namespace PelroVan.WPF.ViewModels {
    public partial class SelectSchemaTypeViewModel : ObservableObject {
        [ObservableProperty]
        private XamlType _SelectedType;
        public event EventHandler<NameAndXamlType>? InputAccepted;
        public event EventHandler? InputCancelled;

        /// <summary>
        /// Each read builds a new RelayCommand whose can-execute always returns true, so the bound
        /// control is never disabled and no CanExecute refresh is needed.
        /// </summary>
        public ICommand AcceptInputCommand {
            get {
                return new RelayCommand(
                    AcceptInput, () => true
                );
            }
        }

        public ICommand CancelInputCommand {
            get {
                return new RelayCommand(
                    CancelInput, () => true
                );
            }
        }

        public ICommand SelectTypeCommand {
            get {
                return new RelayCommand<XamlType>(
                    SelectType, _ => true
                );
            }
        }

        public ICommand ShowTileDescriptionCommand {
            get {
                return new RelayCommand<XamlType>(
                    ShowTileDescription, _ => true
                );
            }
        }

        public ICommand ClearTileDescriptionCommand {
            get {
                return new RelayCommand(
                    ClearTileDescription, () => true
                );
            }
        }

        private void ShowTileDescription(XamlType item) {
            // Indexing throws KeyNotFoundException for any XamlType that is not one of the three
            // keys in _TileDescriptions.
            TileDescription = _TileDescriptions[item];
        }

        private void ClearTileDescription() {
            TileDescription = "";
        }

        private void AcceptInput() {
            NameAndXamlType selectedItem = new(SelectedName, SelectedType);
            InputAccepted?.Invoke(this, selectedItem);
        }

        private void CancelInput() {
            InputCancelled?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// SelectedType is set before AcceptInput runs, so the NameAndXamlType it builds already
        /// carries the newly picked type.
        /// </summary>
        private void SelectType(XamlType xamlType) {
            SelectedType = xamlType;
            AcceptInput();
        }

        #region "Properties"
        [ObservableProperty]
        private string _SelectedName = "";

        [ObservableProperty]
        private string _TileDescription = "";
        #endregion

        #region "Dictionaries"
        /// <summary>
        /// Static and shared by every instance; it is only ever read.
        /// </summary>
        private static readonly Dictionary<XamlType, string> _TileDescriptions = new() {
            { XamlType.Default, "Creates a default wpf xaml schema" },
            { XamlType.Xamarin, "Creates a xamarin schema used for mobile views" },
            { XamlType.Avalonia, "Creates a avalonia schema used for avalonia applications" },
        };
        #endregion
    }
}
