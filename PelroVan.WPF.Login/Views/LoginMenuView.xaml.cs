/*
 * Hosts the login hamburger menu and keeps its highlighted entry and width in step with navigation
 * messages. Messages that name a target view go through SwitchView, which looks the view type up
 * in a dictionary built once from the XAML items and selects the matching entry. A click on an
 * entry either runs a direct command or broadcasts a SwitchLoginMenuMessage. This view receives
 * that message too, so a flag set on mouse-down makes the echoed SwitchView return early. Toggling
 * LoginMenuOpen resizes the menu and announces the new state with MenuOpenChangedMessage.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.Controls;
using SiMon_Common.Messages;
using PelroVan.WPF.Controls;
using PelroVan.WPF.Login.Enums;
using PelroVan.WPF.Login.Messages;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.Login.Views
{
    [INotifyPropertyChanged]
    [ObservableRecipient]
    public partial class LoginMenuView :
        UserControl,
        IRecipient<SwitchLoginMenuMessage>,
        IRecipient<ChangeToLoginMaskMessage>,
        IRecipient<EnableBackOptionMessage>
    {
        private const double _ClosedControlWidth = 48d;
        private const double _OpenControlWidth = 250d;

        /// <summary>
        /// Maps a view type to the menu entry to highlight for it; for a view inside a group this
        /// is the group entry, not the sub-item.
        /// </summary>
        private readonly Dictionary<Type, ConfigHamburgerItem> _MenuItemDictionary = new();
        private bool _LoadedOnce = true;

        /// <summary>
        /// Whether the next <see cref="SwitchView"/>-call was triggered by a click on a menu item
        /// and should therefore be skipped.
        /// </summary>
        private bool _LastCallWasMenuItemClick;
        
        #region Properties

        [ObservableProperty]
        private ConfigHamburgerItem _SelectedHamburgerItem;

        [ObservableProperty]
        private double _ControlWidth;

        [ObservableProperty]
        private double _LoginMenuWidth;

        /// <summary>
        /// Flag which determines whether the login menu is open or closed.
        /// </summary>
        [ObservableProperty]
        private bool _LoginMenuOpen;

        #endregion

        #region Construction

        public LoginMenuView(IMessenger messenger)
        {
            InitializeComponent();
            
            // Runs after InitializeComponent because the lookup reads the ItemsSource defined in
            // XAML; if that is not a HamburgerMenuItemCollection, the dictionary stays empty and
            // every SwitchView returns false.
            CreateMenuItemLookupDictionary();
            
            // The messenger is assigned before IsActive because activation registers this view's
            // IRecipient handlers with the current Messenger.
            Messenger = messenger;
            IsActive = true;

            PropertyChanged += LoginMenuView_PropertyChanged;
            // Through the handler below, this also sets both widths to 250 and sends an initial
            // MenuOpenChangedMessage(true).
            LoginMenuOpen = true; //needed because otherwise with a 'false' request, the event would not fire.
        }

        private void LoginMenuView_PropertyChanged(object? sender,
                                                   System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(LoginMenuOpen):
                {
                    if (LoginMenuOpen)
                    {
                        LoginMenuWidth = _OpenControlWidth;
                        ControlWidth = _OpenControlWidth;
                    }
                    else
                    {
                        LoginMenuWidth = _ClosedControlWidth;
                        ControlWidth = _ClosedControlWidth;
                    }

                    // Sent on every change of LoginMenuOpen, after both widths are updated,
                    // carrying the new open state.
                    MenuOpenChangedMessage message = new(LoginMenuOpen);
                    Messenger.Send(message);
                    break;
                }
            }
        }

        #endregion

        #region Message Handling

        public async void Receive(ChangeToLoginMaskMessage message)
        {
            // The bool from SwitchView is discarded, so a view type with no menu entry leaves the
            // selection unchanged without any error.
            await SwitchView(typeof(LoginView));
        }

        // Wenn eine Message eingeht welche das LoginMenu auf eine andere Ansicht setzt
        public async void Receive(SwitchLoginMenuMessage message)
        {
            await SwitchView(message.TargetView);
        }

        public void Receive(EnableBackOptionMessage message)
        {
            BackOptionItem.IsVisible = true;
        }
        #endregion

        private void HamburgerMenuControl_OnItemInvoked(object sender, HamburgerMenuItemInvokedEventArgs args)
        {
            // not used
        }

        private async void Control_Loaded(object sender, RoutedEventArgs e)
        {
            if(!_LoadedOnce) return;

            // Highlights the StoredLoginsView entry when the control is loaded.
            await SwitchView(typeof(StoredLoginsView));

            _LoadedOnce = true;
        }
        
        private void HamburgerMenuItem_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Set before the sender is checked, so it also stays set when the sender carries no
            // menu item or the item runs a direct command; the next SwitchView, whatever its
            // origin, then returns early and clears it.
            _LastCallWasMenuItemClick = true;

            // Get the clicked menu item from the sender
            if (sender is not FrameworkElement { DataContext: ConfigHamburgerItem menuItem }) return;

            // Check if this item has a direct command
            if (menuItem.HasDirectCommand && menuItem.DirectCommandParameter is LoginMenuDirectCommand command)
            {
                HandleDirectCommand(command);
                return;
            }

            // Otherwise, proceed with normal view navigation
            var targetPageType = menuItem.TargetPageType;
            NavigateToView(targetPageType);
        }

        private void HandleDirectCommand(LoginMenuDirectCommand command)
        {
            // Only Back produces a message; Nothing and any other value have no effect.
            switch (command)
            {
                case LoginMenuDirectCommand.Nothing:
                    // No action
                    break;

                case LoginMenuDirectCommand.Back:
                    // Directly send the navigate back message
                    Messenger.Send(new NavigateBackMessage());
                    break;

            }
        }

        private void NavigateToView(Type? targetView)
        {
            // An entry without a TargetPageType, such as a group entry, sends nothing.
            if (targetView == null) return;
            Trace.TraceInformation($"Attempting to open view '{targetView}'");

            SwitchLoginMenuMessage message = new(targetView);
            Messenger.Send(message);
        }

        /// <summary>
        /// Method to set the view which is to be displayed in the OptionsView
        /// </summary>
        /// <param name="targetView"></param>
        /// <returns></returns>
        private async Task<bool> SwitchView(Type targetView) 
        {
            // Click-initiated navigation: the menu item is already selected, so nothing is left to do.
            if (_LastCallWasMenuItemClick)
            {
                _LastCallWasMenuItemClick = false;
                return true;
            }

            // Example: if LoginView is a sub-item of a group, the lookup returns the group entry,
            // so the group is highlighted; a type that was never registered returns false and
            // leaves the selection unchanged.
            if (!_MenuItemDictionary.TryGetValue(targetView, out var itemToSet)) return false;
            if (itemToSet is null) return false;

            SelectedHamburgerItem = itemToSet;
            // Nothing is really awaited, so the method completes synchronously and the returned
            // Task is already finished.
            await Task.CompletedTask;

            return true;
        }

        private void CreateMenuItemLookupDictionary()
        {
            if (HamburgerMenuControl.ItemsSource is null) return;
            if (HamburgerMenuControl.ItemsSource is not HamburgerMenuItemCollection itemCollection) return;

            var items = itemCollection.OfType<ConfigHamburgerItem>();
            // Entries without a target type are treated as groups whose ContainedItems carry the
            // targets; groups are processed first, so a type found both in a group and as a
            // top-level entry maps to the group.
            var itemsWithoutTargetType = items.Where(x => x.TargetPageType is null);
            var itemsWithTargetType = items.Where(x => x.TargetPageType is not null);

            foreach (ConfigHamburgerItem item in itemsWithoutTargetType)
            {
                // If it is not a subitem, iterate over containing elements
                if(item.IsSubItem) continue;

                foreach (ConfigHamburgerItem subItem in item.ContainedItems)
                {
                    if (subItem.TargetPageType is null) continue;
                    if (_MenuItemDictionary.ContainsKey(subItem.TargetPageType)) 
                    {
                        continue;
                    }
            
                    // The key is the sub-item's target type, but the value is the parent group
                    // item.
                    _MenuItemDictionary.Add(subItem.TargetPageType, item);
                }
            }

            foreach (ConfigHamburgerItem item in itemsWithTargetType)
            {
                if (item.TargetPageType is null) continue;
                if (_MenuItemDictionary.ContainsKey(item.TargetPageType))
                {
                    continue;
                }

                // The first occurrence wins; a later entry with the same type is skipped instead
                // of making Add throw.
                _MenuItemDictionary.Add(item.TargetPageType, item);
            }
        }
    }
}
