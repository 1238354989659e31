/*
 * Hosts a HostLogView inside a user control and builds its HostLogControlViewModel from a
 * clsCacheBase and an IDataKonfigPushService. When the control is created in code, both are passed
 * to the constructor and the view is built at once. When it is created from XAML, they arrive
 * through the Cache and DataKonfigPushService dependency properties and the view is built in the
 * Loaded handler. The control raises PropertyChanged for HostLogView and HasCloseButton so
 * bindings can follow them, and passes close-button clicks to its owner through WantsToClose.
 */
using System;
using System.Windows;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces.Services;
using PelroVan.WPF.ViewModels;
using PelroVan.WPF.Views;
using System.Diagnostics;
using System.Windows.Controls;



namespace PelroVan.WPF.Controls;

/// <summary>
/// Interaktionslogik für HostLogControl.xaml
/// </summary>
public partial class HostLogControl : UserControl, System.ComponentModel.INotifyPropertyChanged
{

    /// <summary>
    /// True while the view still has to be built from the dependency properties; once it is false,
    /// later Loaded events leave the existing view in place.
    /// </summary>
    private bool _ViewNeedsToBeEvaluatedDuringLoading;

    /// <summary>
    /// Konstruktor ohne Parameter
    /// Wird verwendet, wenn das UserControl im XAML verwendet wird.
    /// </summary>
    public HostLogControl()
    {
        InitializeComponent();
        // Property values from XAML can only be applied after the constructor returns, so building
        // the view waits for Control_Loaded.
        _ViewNeedsToBeEvaluatedDuringLoading = true;
    }

    /// <summary>
    /// Konstruktor mit Parameter
    /// Wird verwendet, wenn das UserControl per Code beim Programmstart erstellt wird.
    /// </summary>
    /// <param name="cache"></param>
    public HostLogControl(clsCacheBase cache, IDataKonfigPushService dataKonfigPushService)
    {
        InitializeComponent();
        HostLogControlViewModel viewModel = new(cache, dataKonfigPushService);
        HostLogView = new HostLogView(viewModel);
        // Clearing the flag stops Control_Loaded from replacing this view with one built from the
        // dependency properties.
        _ViewNeedsToBeEvaluatedDuringLoading = false;
    }

    public event System.ComponentModel.PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler? WantsToClose;

    /// <summary>
    /// Stays null on the XAML path until Control_Loaded finds both dependencies set.
    /// </summary>
    private HostLogView _HostLogView;
    public HostLogView HostLogView
    {
        get { return _HostLogView; }
        set
        {
            SetProperty(ref _HostLogView, value, nameof(HostLogView));
        }
    }

    private void Control_Loaded(object sender, RoutedEventArgs e)
    {
        // Controls created in code, and XAML controls whose view is already built, skip the rest.
        if (!_ViewNeedsToBeEvaluatedDuringLoading)
            return;

        clsCacheBase? cache = Cache;
        IDataKonfigPushService? dataKonfigPushService = DataKonfigPushService;

        // If either dependency is missing, only a trace is written and the flag stays true, so the
        // next Loaded event tries again; the property-changed callbacks below never build the view
        // themselves.
        if (cache == null)
        {
            Trace.WriteLine("Cache was null");
        }
        else if (dataKonfigPushService == null)
        {
            Trace.WriteLine("DataKonfigPushService was null");
        }
        else
        {
            HostLogControlViewModel viewModel = new(cache, dataKonfigPushService);
            HostLogView = new HostLogView(viewModel);
            _ViewNeedsToBeEvaluatedDuringLoading = false;
        }
    }

    protected void OnPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string property = "")
    {
        PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(property));
    }
    /// <summary>
    /// Stores the value and raises PropertyChanged only when object.Equals reports a change, so
    /// assigning the same view twice notifies nobody; any exception, including one thrown by a
    /// PropertyChanged handler, goes to debug output instead of propagating.
    /// </summary>
    protected void SetProperty<T>(ref T property, T value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = "")
    {
        try
        {
            if (object.Equals(property, value))
                return;
            property = value;
            OnPropertyChanged(propertyName);
        }
        catch(Exception ex)
        {
            System.Diagnostics.Debug.WriteLine(ex);
        }
    }

    #region clsCache

    public static readonly DependencyProperty CacheProperty =
        DependencyProperty.Register(nameof(Cache),
                                    typeof(clsCacheBase),
                                    typeof(HostLogControl),
                                    new PropertyMetadata(null, CachePropertyChanged));

    public clsCacheBase Cache
    {
        get => (clsCacheBase)GetValue(CacheProperty);
        set => SetValue(CacheProperty, value);
    }

    /// <summary>
    /// DependencyProperty Changed callback method
    /// </summary>
    private static void CachePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        // Only traces the new value; the view is built from it in Control_Loaded.
        if (d is HostLogControl host && 
            e.NewValue is clsCacheBase cache)
        {
            Trace.WriteLine("[HostLogControl] Cache set by dependency property");
        }
    }

    #endregion

    #region IDataKonfigPushService

    public static readonly DependencyProperty DataKonfigPushServiceProperty =
        DependencyProperty.Register(nameof(DataKonfigPushService),
                                    typeof(IDataKonfigPushService),
                                    typeof(HostLogControl),
                                    new PropertyMetadata(null, DataKonfigPushServicePropertyChanged));

    public IDataKonfigPushService DataKonfigPushService
    {
        get => (IDataKonfigPushService)GetValue(DataKonfigPushServiceProperty);
        set => SetValue(DataKonfigPushServiceProperty, value);
    }

    /// <summary>
    /// DependencyProperty Changed callback method
    /// </summary>
    private static void DataKonfigPushServicePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is HostLogControl host && 
            e.NewValue is IDataKonfigPushService dataKonfigPushService)
        {
            Trace.WriteLine("[HostLogControl] DataKonfigPushService set by dependency property");
        }
    }

    #endregion


    #region HasCloseButton

    /// <summary>
    /// Defaults to false.
    /// </summary>
    public static readonly DependencyProperty HasCloseButtonProperty =
        DependencyProperty.Register(nameof(HasCloseButton),
                                    typeof(bool),
                                    typeof(HostLogControl),
                                    new PropertyMetadata(false, HasCloseButtonPropertyChanged));

    public bool HasCloseButton
    {
        get => (bool)GetValue(HasCloseButtonProperty);
        set => SetValue(HasCloseButtonProperty, value);
    }

    /// <summary>
    /// DependencyProperty Changed callback method
    /// </summary>
    private static void HasCloseButtonPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is HostLogControl host &&
            e.NewValue is bool HasCloseButton)
        {
            // Also raised through INotifyPropertyChanged, so bindings that listen to this
            // control's PropertyChanged event see the change as well.
            host.OnPropertyChanged(nameof(HasCloseButton));
        }
    }

    #endregion

    private void CloseButton_Click(object sender, RoutedEventArgs e)
    {
        // The control does not close itself; whoever subscribes to WantsToClose decides what
        // happens.
        WantsToClose?.Invoke(this, EventArgs.Empty);
    }
}
