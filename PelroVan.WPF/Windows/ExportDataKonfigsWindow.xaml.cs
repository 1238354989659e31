/*
 * Hosts a multi-page export dialog whose visible page follows the view model's CurrentMenuType.
 * The constructor creates a messenger owned by this window and passes it to the view model, so a
 * CloseLocalWindowMessage sent on it closes only this window. When CurrentMenuType changes, the
 * window maps the new type to a UserControl. It builds each page once, keeps it in a cache and
 * publishes it through CurrentView, which raises its own change notification for binding.
 * Control_OnClosing calls CleanUp, which detaches from the view model and empties the cache.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using MahApps.Metro.Controls;
using SiMon_Classes;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using PelroVan.WPF.ViewModels;
using PelroVan.WPF.Views;

#endregion

namespace PelroVan.WPF.Windows;

/// <summary>
/// Interaction logic for ExportDataKonfigsWindow.xaml
/// </summary>
public partial class ExportDataKonfigsWindow : MetroWindow, INotifyPropertyChanged, ICleanUp
{
    #region Fields

    /// <summary>
    /// Pages already built, one per menu type, so switching back to a page shows the same instance
    /// instead of a fresh one.
    /// </summary>
    private readonly Dictionary<ExportDatakonfigMenuType, UserControl> _CachedControls = [];
    /// <summary>
    /// Messenger private to this window and its view model, separate from any application-wide
    /// messenger.
    /// </summary>
    private readonly IMessenger _Messenger;

    private UserControl _CurrentView;
    #endregion

    #region Properties

    /// <summary>
    /// Only meaningful after the constructor has set DataContext to the view model.
    /// </summary>
    public ExportDataKonfigsViewModel ViewModel => (ExportDataKonfigsViewModel)DataContext;

    public UserControl CurrentView
    {
        get => _CurrentView;
        // Goes through SetProperty, so PropertyChanged fires only when a different page is
        // assigned.
        set => SetProperty(ref _CurrentView, value);

    }
    #endregion

    #region Constructor

    public ExportDataKonfigsWindow(clsCacheBase cache, List<clsDataKonfig> dks,
        ISimonDialogService dialogService,
        ILogger logger)
    {
        InitializeComponent();

        // Created before the view model because the view model takes it as a constructor argument.
        _Messenger = new WeakReferenceMessenger();

        ExportDataKonfigsViewModel vm = new(cache, dks, dialogService, _Messenger, logger);

        DataContext = vm;

        RegisterMessageHandler();

        // Detached again in CleanUp so the view model stops holding a reference to this window.
        vm.PropertyChanged += Vm_PropertyChanged;

        // The first page is always SelectColumns, whatever CurrentMenuType holds.
        LoadMenuControl(ExportDatakonfigMenuType.SelectColumns);

}

    private void Vm_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        // Only menu type changes swap the page; every other view model property change is ignored.
        if (string.Equals(e.PropertyName, nameof(ExportDataKonfigsViewModel.CurrentMenuType)))
        {
            var currentType = ViewModel.CurrentMenuType;
            LoadMenuControl(currentType);
        }
    }
    #endregion

    #region MessageHandler

    private void RegisterMessageHandler()
    {
        _Messenger.Register<CloseLocalWindowMessage>(this, HandleCloseLocalWindowMessage);
    }

    private void UnregisterMessageHandler()
    {
        _Messenger.Unregister<CloseLocalWindowMessage>(this);
    }
    #endregion


    #region MessageHandler

    private void HandleCloseLocalWindowMessage(object recipient, CloseLocalWindowMessage message)
    {
        Close();
    }
    #endregion

    #region Menu loader

    private void LoadMenuControl(ExportDatakonfigMenuType type)
    {
        // A cached entry that is null counts as missing and is rebuilt.
        if (!_CachedControls.TryGetValue(type, out var control) || control == null)
        {
            control = CreateMenuControl(type);
            _CachedControls[type] = control;
        }

        CurrentView = control;
    }

    /// <summary>
    /// A menu type outside the three known ones gets an empty UserControl, which is then cached
    /// like any other page.
    /// </summary>
    private UserControl CreateMenuControl(ExportDatakonfigMenuType type)
    {
        return type switch
        {
            ExportDatakonfigMenuType.SelectColumns => new ExportPropertySelectionView(),
            ExportDatakonfigMenuType.OrderColumns => new ExportOrderView(),
            ExportDatakonfigMenuType.ExportKonfigs => new ExportSettings(),
            _ => new UserControl()
        };
    }
    #endregion

    #region Inotify

    public event PropertyChangedEventHandler? PropertyChanged;

    protected void OnPropertyChanged([CallerMemberName] string property = "")
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(property));
    }

    protected void SetProperty<T>(ref T property, T value,
        [CallerMemberName] string propertyName = "")
    {
        try
        {
            // object.Equals compares by value or by the type's Equals override, and an unchanged
            // value raises no notification.
            if (Equals(property, value))
                return;

            property = value;

            // Any exception thrown by a subscriber is written to debug output and swallowed, but
            // the field has already been updated by then.
            OnPropertyChanged(propertyName);
        }
        catch (Exception ex)
        {
            System.Diagnostics.Debug.WriteLine(ex);
        }
    }
    #endregion

    #region Closing

    /// <summary>
    /// Can run more than once without harm, since unsubscribing an absent handler and clearing an
    /// empty dictionary both do nothing.
    /// </summary>
    public void CleanUp()
    {
        ViewModel.PropertyChanged -= Vm_PropertyChanged;
        _CachedControls.Clear();
    }

    private void Control_OnClosing(object sender, System.ComponentModel.CancelEventArgs e)
    {
        CleanUp();
    }
    #endregion

}
