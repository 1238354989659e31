using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using PelroVan.WPF.Login.Enums;
using PelroVan.WPF.Login.Models;
using System;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Login.Controls
{
    /// <summary>
    /// Interaction logic for SlimGroupedItemToolTipButtonControl.xaml
    /// </summary>
    public partial class SlimGroupedItemToolTipButtonControl : UserControl
    {
        public SlimGroupedItemToolTipButtonControl()
        {
            InitializeComponent();
        }



        /// <summary>
        /// All the menu items share this handler, and each item's Tag decides which action runs.
        /// Event handlers must return void, so the click returns at the first await while the
        /// command keeps running.
        /// </summary>
        private async void TriggerActionHandler(object? sender, RoutedEventArgs e)
        {
            // Tag must be a ProfileActionType
            if (sender is not FrameworkElement fwe || fwe.Tag is not ProfileActionType itemCommand)
                return;

            // These are the properties we already expose on the button
            clsUserProfile? profile = Profile;
            // Profile and Bag are read when the item is clicked, not when the menu opens. Either
            // may be null and is passed on as null.
            clsUserProfileBag? bag = Bag;

            // Wrap them up for the command
            ProfileActionArgs args = new ProfileActionArgs(itemCommand, profile, bag);

            // If no command is bound, or CanExecute rejects these args, nothing runs. CanExecute
            // gets the same args as ExecuteAsync, so it can decide per action and per profile.
            if (ToolTipItemSelectedCommand?.CanExecute(args) == true)
                await ToolTipItemSelectedCommand.ExecuteAsync(args);

        }




        /// <summary>
        /// Bindings use the registered name "ToolTipItemSelectedCommand", not the name of the
        /// ConnectCommandProperty field.
        /// </summary>
        public IAsyncRelayCommand ToolTipItemSelectedCommand
        {
            get { return (IAsyncRelayCommand)GetValue(ConnectCommandProperty); }
            set { SetValue(ConnectCommandProperty, value); }
        }

        // Using a DependencyProperty as the backing store for ConnectCommand.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty ConnectCommandProperty =
            DependencyProperty.Register("ToolTipItemSelectedCommand", typeof(IAsyncRelayCommand), typeof(SlimGroupedItemToolTipButtonControl), new PropertyMetadata(null, new PropertyChangedCallback(ConnectCommandPropertyChanged)));
        private static void ConnectCommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is GroupedItemToolTipButtonControl Control && e.NewValue is IAsyncRelayCommand asyncrelaycommand)
            {

            }
        }


        /// <summary>
        /// Links back up to the profile that owns the button
        /// This control will appear in, when the profile is used in a GroupedItemToolTipButtonControl
        /// </summary>

        public clsUserProfile? Profile
        {
            // Casting an unset (null) value gives null, so Profile reads null until one is bound.
            get { return (clsUserProfile)GetValue(ProfileProperty); }
            set { SetValue(ProfileProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Profile.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty ProfileProperty =
            DependencyProperty.Register("Profile", typeof(clsUserProfile), typeof(SlimGroupedItemToolTipButtonControl), new PropertyMetadata(null, new PropertyChangedCallback(ProfilePropertyChanged)));
        private static void ProfilePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is GroupedItemToolTipButtonControl Control && e.NewValue is clsUserProfile profile)
            {

            }
        }




        public clsUserProfileBag? Bag
        {
            get { return (clsUserProfileBag)GetValue(BagProperty); }
            set { SetValue(BagProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Bag.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty BagProperty =
            DependencyProperty.Register("Bag", typeof(clsUserProfileBag), typeof(SlimGroupedItemToolTipButtonControl), new PropertyMetadata(null, new PropertyChangedCallback(BagPropertyChanged)));
        private static void BagPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is GroupedItemToolTipButtonControl Control && e.NewValue is clsUserProfileBag bag)
            {

            }
        }
    }
}
