/*
 * Rebuilds a bindable list of markdown tabs from a package description set as DataContext,
 * skipping entries with blank content and hiding entries not visible to users unless
 * ShowDeveloperNotes is true. A rebuild runs on Loaded, on each DataContext change and on each
 * change of ShowDeveloperNotes, and every rebuild starts from an empty list. Wheel events are
 * caught in preview and re-raised from the control itself.
 */
#region Include
using PelroVan.WPF.Models;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CommunityToolkit.Mvvm.ComponentModel;
using System.Collections.ObjectModel;
using SiMon_Classes;
#endregion
namespace PelroVan.WPF.Controls;

[INotifyPropertyChanged]
public partial class PackageInfoMarkdownControl : UserControl
{
    // ObservableCollection to bind to the control in the UI
    public ObservableCollection<MarkdownDisplayEntry> MarkdownEntries { get; } = new();

    // Constructor to initialize the control
    public PackageInfoMarkdownControl()
    {
        // Handlers are attached after InitializeComponent, so MarkdownTabControl exists before
        // UpdateTabControl can run.
        InitializeComponent();
        Loaded += PackageInfoMarkdownControl_Loaded;
        DataContextChanged += PackageInfoMarkdownControl_DataContextChanged;
    }

    // Event handler for DataContext changes
    private void PackageInfoMarkdownControl_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
        UpdateTabControl();
    }

    // Event handler for Loaded event
    private void PackageInfoMarkdownControl_Loaded(object sender, RoutedEventArgs e)
    {
        // Running the rebuild again here is harmless because UpdateTabControl clears the list
        // before refilling it.
        UpdateTabControl();
    }

    // Event handler for PreviewMouseWheel event
    private void PreviewMouseWheelHandler(object sender, MouseWheelEventArgs e)
    {
        // The original event is marked handled and a new bubbling MouseWheelEvent with the same
        // delta is raised from this control, so the wheel reaches the control's ancestors rather
        // than its inner elements.
        e.Handled = true;

        MouseWheelEventArgs eventArgs = new(e.MouseDevice, e.Timestamp, e.Delta)
        {
            RoutedEvent = MouseWheelEvent,
            Source = sender
        };

        RaiseEvent(eventArgs);
    }

    // Method to update the tab control based on DataContext
    private void UpdateTabControl()
    {
        // With a DataContext of any other type or null, the list simply stays empty.
        MarkdownEntries.Clear();

        if (DataContext is not clsPaketBeschreibung packageDescription) return;

        foreach (var entry in packageDescription.MarkdownEntries)
        {
            var title = entry.sname;
            var content = entry.Content;

            if (string.IsNullOrWhiteSpace(content)) continue;

            // Example: with ShowDeveloperNotes false, an entry whose IsVisibleToUser is false is
            // skipped; with it true, every non-blank entry becomes a tab.
            var visibleToUser = entry.IsVisibleToUser;

            // Determine whether to add the entry based on DeveloperNotes and VisibleToUser
            if (!ShowDeveloperNotes && !visibleToUser) continue;

            var tabItem = new MarkdownDisplayEntry
            {
                Title = title,
                FileName = title,
                Content = content,
                VisibleToUser = visibleToUser
            };

            MarkdownEntries.Add(tabItem);
        }

        // Select the first tab if available
        if (MarkdownEntries.Any())
        {
            // The selection is only reset when at least one tab exists.
            MarkdownTabControl.SelectedIndex = 0;
        }
    }

    #region DependencyProperty

    // ShowDeveloperNotes DependencyProperty
    public bool ShowDeveloperNotes
    {
        get { return (bool)GetValue(ShowDeveloperNotesProperty); }
        set { SetValue(ShowDeveloperNotesProperty, value); }
    }

    public static readonly DependencyProperty ShowDeveloperNotesProperty =
        DependencyProperty.Register(nameof(ShowDeveloperNotes), typeof(bool), typeof(PackageInfoMarkdownControl), new PropertyMetadata(false, ShowDeveloperNotesPropertyChanged));
    /// <summary>
    /// Because the flag defaults to false, developer-only entries stay hidden until it is set, and
    /// each change rebuilds the tabs right away.
    /// </summary>
    private static void ShowDeveloperNotesPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is PackageInfoMarkdownControl control && e.NewValue is bool newValue)
        {
            System.Diagnostics.Trace.TraceInformation($"{nameof(PackageInfoMarkdownControl)}.{nameof(ShowDeveloperNotes)}: {newValue}");
            control.UpdateTabControl();
        }
    }
    #endregion
}
