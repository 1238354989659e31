/*
 * A WPF user control that turns a click on one of its elements into a profile action. The clicked
 * element's Tag names the action, and the handler packs it with the control's current Profile and
 * Bag into a ProfileActionArgs that goes to the bound async command. Profile, Bag and the command
 * are dependency properties, so a hosting view can supply them through XAML bindings; the control
 * keeps no other state of its own.
 */
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.Login.Models;
using SiMon_Classes;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Login.Controls
{
    /// <summary>
    /// Interaction logic for GroupedItemToolTipButtonControl.xaml
    /// </summary>
    public partial class GroupedItemToolTipButtonControl : UserControl
    {
        #region ConnectCommand
        /// <summary>
        /// Registered under the name ToolTipItemSelectedCommand rather than the field's own name,
        /// so bindings and styles refer to it as ToolTipItemSelectedCommand; its default is null,
        /// and while it stays null clicks have no effect.
        /// </summary>
        public static readonly DependencyProperty ConnectCommandProperty =
            DependencyProperty.Register(
                nameof(ToolTipItemSelectedCommand),
                typeof(IAsyncRelayCommand),
                typeof(GroupedItemToolTipButtonControl),
                new PropertyMetadata(null, ConnectCommandPropertyChanged));

        public IAsyncRelayCommand? ToolTipItemSelectedCommand
        {
            get => (IAsyncRelayCommand?)GetValue(ConnectCommandProperty);
            set => SetValue(ConnectCommandProperty, value);
        }

        private static void ConnectCommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is GroupedItemToolTipButtonControl sender && e.NewValue is IAsyncRelayCommand newCmd)
            { }
        }
        #endregion


        #region Profile
        /// <summary>
        /// Defaults to null and is passed on unchanged, so a command can receive ProfileActionArgs
        /// whose profile is null.
        /// </summary>
        public static readonly DependencyProperty ProfileProperty =
            DependencyProperty.Register(
                nameof(Profile),
                typeof(clsUserProfile),
                typeof(GroupedItemToolTipButtonControl),
                new PropertyMetadata(null, ProfilePropertyChanged));

        public clsUserProfile? Profile
        {
            get => (clsUserProfile?)GetValue(ProfileProperty);
            set => SetValue(ProfileProperty, value);
        }

        private static void ProfilePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is GroupedItemToolTipButtonControl sender && e.NewValue is clsUserProfile profile)
            { }
        }
        #endregion


        #region Bag
        /// <summary>
        /// Also defaults to null; like Profile, its value at click time is copied into the action
        /// arguments.
        /// </summary>
        public static readonly DependencyProperty BagProperty =
            DependencyProperty.Register(
                nameof(Bag),
                typeof(clsUserProfileBag),
                typeof(GroupedItemToolTipButtonControl),
                new PropertyMetadata(null, BagPropertyChanged));

        public clsUserProfileBag Bag
        {
            get => (clsUserProfileBag)GetValue(BagProperty);
            set => SetValue(BagProperty, value);
        }

        private static void BagPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is GroupedItemToolTipButtonControl sender && e.NewValue is clsUserProfileBag bag)
            { }
        }
        #endregion


        #region Constructor
        public GroupedItemToolTipButtonControl()
        {
            InitializeComponent();
        }
        #endregion


        #region Handlers
        /// <summary>
        /// Any FrameworkElement whose Tag holds a ProfileActionType can raise this handler; a
        /// sender of another kind, or a Tag of another type, makes it return without doing
        /// anything.
        /// </summary>
        private async void TriggerActionHandler(object sender, RoutedEventArgs e)
        {
            if (sender is not FrameworkElement fwe || fwe.Tag is not ProfileActionType itemCommand) return;


            // Profile and Bag are read at the moment of the click, so the arguments carry whatever
            // the bindings hold then.
            var profile = Profile;
            var bag = Bag;

            var args = new ProfileActionArgs(itemCommand, profile, bag);

            // CanExecute sees the same arguments that ExecuteAsync will receive; when the command
            // is null the check yields null, which does not equal true, so nothing runs.
            if (ToolTipItemSelectedCommand?.CanExecute(args) == true)
                await ToolTipItemSelectedCommand.ExecuteAsync(args);
        }
        #endregion

    }
}
