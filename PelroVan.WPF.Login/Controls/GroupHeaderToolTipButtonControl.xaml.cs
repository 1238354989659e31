/*
 * A user control that turns a click on an element tagged with a ProfileGroupActionType into a
 * ProfileGroupActionArgs holding that action and the current Bag. It then passes those args to the
 * bound async command. The command and the bag are dependency properties, so either can be
 * supplied by data binding. A separate ToolTipItemSelected event carries just the action type
 * through its own raise helper.
 */
using SiMon_Classes;
using PelroVan.WPF.Login.Models;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Login.Controls
{
    /// <summary>
    /// Interaction logic for GroupHeaderToolTipButtonControl.xaml
    /// </summary>
    public partial class GroupHeaderToolTipButtonControl : UserControl
    {
        public GroupHeaderToolTipButtonControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Senders that are not FrameworkElements, or whose Tag is not a ProfileGroupActionType,
        /// are ignored, so only elements tagged with an action do anything.
        /// </summary>
        private async void TriggerActionHandler(object sender, RoutedEventArgs e)
        {

            if (sender is not FrameworkElement fwe) return;
            if (fwe.Tag is not ProfileGroupActionType itemCommand) return;

            // Bag is read once at click time, so the args carry whatever bag is bound at that
            // moment.
            var bag = Bag;

            var args  = new  ProfileGroupActionArgs(itemCommand, bag);

            // A null command counts as not executable through the ?? false, so with nothing bound,
            // or CanExecute returning false, the click does nothing.
            if (ToolTipItemSelectedCommand?.CanExecute(args) ?? false)
                await ToolTipItemSelectedCommand.ExecuteAsync(args);
        }


        public event EventHandler<ProfileGroupActionType> ToolTipItemSelected;

        /// <summary>
        /// Raises ToolTipItemSelected with this control as sender; a null check skips the call when
        /// no handler is attached.
        /// </summary>
        private void OnToolTipItemSelected(ProfileGroupActionType item)
        {
            ToolTipItemSelected?.Invoke(this, item);
        }




        /// <summary>
        /// Bindings must use the registered name "ToolTipItemSelectedCommand", not the field name.
        /// </summary>
        public static readonly DependencyProperty ConnectCommandProperty =
        DependencyProperty.Register("ToolTipItemSelectedCommand",
                  typeof(CommunityToolkit.Mvvm.Input.IAsyncRelayCommand),
                  typeof(GroupHeaderToolTipButtonControl),
                  new PropertyMetadata(null, ConnectCommandPropertyChanged));



        public CommunityToolkit.Mvvm.Input.IAsyncRelayCommand ToolTipItemSelectedCommand
        {
            get { return (CommunityToolkit.Mvvm.Input.IAsyncRelayCommand)GetValue(ConnectCommandProperty); }
            set { SetValue(ConnectCommandProperty, value); }
        }



        /// <summary>
        /// Only a newly set IAsyncRelayCommand is traced; clearing the property to null writes
        /// nothing.
        /// </summary>
        private static void ConnectCommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is GroupHeaderToolTipButtonControl control && e.NewValue is CommunityToolkit.Mvvm.Input.IAsyncRelayCommand c)
            {
                System.Diagnostics.Trace.WriteLine("GroupHeaderToolTipButtonControl: ToolTipItemSelectedCommand dp was set");
            }
        }


        public static readonly DependencyProperty BagProperty =
        DependencyProperty.Register("Bag",
              typeof(clsUserProfileBag),
              typeof(GroupHeaderToolTipButtonControl),
              new PropertyMetadata(null, BagPropertyChanged));



        public clsUserProfileBag Bag
        {
            get { return (clsUserProfileBag)GetValue(BagProperty); }
            set { SetValue(BagProperty, value); }
        }

        private static void BagPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is GroupHeaderToolTipButtonControl bpc && e.NewValue is clsUserProfileBag c)
            {

            }
        }

    }
}
