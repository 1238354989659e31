using SiMon_Classes;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls;

/// <summary>
/// Interaction logic for DataKonfigTypeCombobox.xaml
/// </summary>
public partial class DataKonfigTypeCombobox : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// Property-Changed-Event
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged = delegate { };

    /// <summary>
    /// Creates a new instance of the combobox
    /// </summary>
    public DataKonfigTypeCombobox()
    {
        InitializeComponent();

        // Built once per instance, after InitializeComponent so bindings receive the change
        // notification. _nix is left out, so it can never be picked from the list.
        AvailableEnumValues = new(modEnumHelper.GetAllValuesAndDescriptions(typeof(clsDataKonfig.DataKonfigTyp)).Where(x => (clsDataKonfig.DataKonfigTyp)x.EnumValue != clsDataKonfig.DataKonfigTyp._nix));

        // Runs before any caller can set SelectedEnumValue, so this matches the registered default
        // _Numeric. Find yields null if no entry matches. Later changes to SelectedEnumValue do not
        // update this description.
        SelectedEnumValueDescription = AvailableEnumValues.Find(x => (clsDataKonfig.DataKonfigTyp)x.EnumValue == SelectedEnumValue);
    }

    /// <summary>
    /// <see cref="SelectedEnumValue"/>
    /// </summary>
    public static readonly DependencyProperty SelectedEnumValueProperty = DependencyProperty.Register(

        nameof(SelectedEnumValue),

        typeof(clsDataKonfig.DataKonfigTyp),

        typeof(DataKonfigTypeCombobox),

        new PropertyMetadata(

            clsDataKonfig.DataKonfigTyp._Numeric,   // Standard-Wert

            SelectedEnumValuePropertyChanged));

    /// <summary>
    /// Gets/sets the description of the selected enum value
    /// </summary>
    public EnumValueDescription SelectedEnumValueDescription
    {
        get => _SelectedEnumValueDescription;

        set => SetProperty(ref _SelectedEnumValueDescription, value);
    }
    private EnumValueDescription _SelectedEnumValueDescription;

    /// <summary>
    /// A list containing all the values of the selected enumeration and additionally a description which is defined on the enumeration lists.
    /// </summary>
    public List<EnumValueDescription> AvailableEnumValues
    {
        get => _AvailableEnumValues;

        set => SetProperty(ref _AvailableEnumValues, value);
    }
    private List<EnumValueDescription> _AvailableEnumValues;

    /// <summary>
    /// Gets or sets the currently selected enum value
    /// </summary>
    public clsDataKonfig.DataKonfigTyp SelectedEnumValue
    {
        get { return (clsDataKonfig.DataKonfigTyp)GetValue(SelectedEnumValueProperty); }
        set
        {
            SetValue(SelectedEnumValueProperty, value);
        }
    }

    /// <summary>
    /// Called when <see cref="SelectedEnumValueProperty"/> has changed
    /// </summary>
    /// <param name="d"></param>
    /// <param name="e"></param>
    private static void SelectedEnumValuePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is not DataKonfigTypeCombobox control)
            return;

        // Also raises INotifyPropertyChanged for the dependency property, so listeners on
        // PropertyChanged see value changes, including those made by bindings.
        control.OnPropertyChanged(nameof(SelectedEnumValue));
    }

    /// <summary>
    /// Sets the value of a property of the instance
    /// </summary>
    /// <param name="property">The reference to the property</param>
    /// <param name="value">The value of the property to set</param>
    /// <param name="propertyName">The name of the property to set</param>
    private void SetProperty<T>(ref T property, T value, [CallerMemberName] string propertyName = "")
    {
        try
        {
            // Unchanged values raise no event. For lists this compares references, so mutating the
            // same list notifies nobody.
            if (Equals(property, value))
                return;

            property = value;
            OnPropertyChanged(propertyName);
        }
        catch (Exception ex)
        {
            // Exceptions, including those thrown by PropertyChanged handlers, are only written to
            // debug output. The field may already hold the new value.
            Debug.WriteLine(ex);
        }
    }

    /// <summary>
    /// Invokes the property-changed-event
    /// </summary>
    /// <param name="property"></param>
    protected void OnPropertyChanged([CallerMemberName] string property = "")
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(property));
    }

    private void Control_Loaded(object sender, RoutedEventArgs e)
    {

    }
}
