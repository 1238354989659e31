/*
 * Holds the color picked in the color picker dialog. Accepting raises InputAccepted with
 * CurrentColor as it is at that moment, and cancelling raises InputCancelled with no data, so
 * subscribers decide what to do with the dialog. Both commands can always execute.
 */
using System.Windows.Input;
using System.Windows.Media;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.Interfaces;
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.ViewModels
{
    /// <summary>
    /// Das ViewModel für den ColorPicker Dialog
    /// </summary>
    public class ColorPickerViewModel : ObservableObject, IDialogViewModel<Color>
    {
        private Color _CurrentColor;
        /// <summary>
        /// Die aktuelle Farbe
        /// </summary>
        public Color CurrentColor
        {
            get => _CurrentColor;
            // SetProperty only assigns and raises PropertyChanged when the color actually differs,
            // which keeps two-way bindings from looping.
            set => SetProperty(ref _CurrentColor, value);
        }

        /// <inheritdoc />
        public event EventHandler<Color>? InputAccepted;
        /// <inheritdoc />
        public event EventHandler? InputCancelled;

        /// <inheritdoc />
        public ICommand AcceptInputCommand => new RelayCommand(AcceptInput, () => true);
        /// <inheritdoc />
        public ICommand CancelInputCommand => new RelayCommand(CancelInput, () => true);

        /// <summary>
        /// The color is read when the command runs, so the accepted value is the last one set
        /// through CurrentColor.
        /// </summary>
        private void AcceptInput() => InputAccepted?.Invoke(this, CurrentColor);
        private void CancelInput() => InputCancelled?.Invoke(this, EventArgs.Empty);

        /// <inheritdoc />
        public ColorPickerViewModel()
        {
        }
    }
}
