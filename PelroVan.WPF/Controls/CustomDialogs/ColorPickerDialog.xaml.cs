using MahApps.Metro.Controls.Dialogs;
using PelroVan.WPF.ViewModels;
using System.Windows.Media;

namespace PelroVan.WPF.Controls.CustomDialogs
{
    /// <summary>
    /// Lets the user pick a colour, starting from the preselected one; the colour comes back
    /// through InputAccepted.
    /// </summary>
    public partial class ColorPickerDialog : CustomDialog
    {
        public ColorPickerDialog(string title, string message, Color preselectedColor)
        {
            InitializeComponent();
            Title = title;
            Message_TextBlock.Text = message;

            var vm = (ColorPickerViewModel)Picker_View.DataContext;
            vm.CurrentColor = preselectedColor;
            vm.InputAccepted += (_, e) => InputAccepted?.Invoke(this, e);
            vm.InputCancelled += (_, e) => InputCancelled?.Invoke(this, e);
        }

        public event EventHandler<Color> InputAccepted;

        public event EventHandler InputCancelled;
    }
}
