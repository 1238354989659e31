/*
 * A WPF user control that shows the notifications of an INotificationManagerService supplied
 * through its NotificationManager dependency property. The service's Notifications collection is
 * read once, when the control raises Loaded, and exposed through the control's own Notifications
 * property. A left mouse press on a notification's list item starts hiding that notification, but
 * only if the notification allows being hidden by selection.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using SiMon_Common.Services.Notifications;

namespace PelroVan.WPF.Controls;

/// <summary>
/// Interaction logic for NotificationManagerControl.xaml
/// </summary>
public partial class NotificationManagerControl : UserControl
{
    public NotificationManagerControl()
    {
        InitializeComponent();

        // Reading the service in Loaded rather than in the constructor means a NotificationManager
        // value set from markup or a binding is already available.
        Loaded += NotificationManagerControl_Loaded;
    }

    #region Event Handling
    private void NotificationManagerControl_Loaded(object sender, RoutedEventArgs e)
    {
        // With no service assigned, Notifications stays null.
        if (NotificationManager is null)
            return;

        // The service's collection instance is shared, not copied, so additions and removals made
        // by the service show up through this property.
        Notifications = NotificationManager.Notifications;
    }
    #endregion //Event Handling

    #region Properties
    #region PROP NotificationManager
    public ObservableCollection<Notification> Notifications { get; private set; }

    public INotificationManagerService NotificationManager
    {
        get => (INotificationManagerService)GetValue(NotificationManagerProperty);
        set => SetValue(NotificationManagerProperty, value);
    }
    public static readonly DependencyProperty NotificationManagerProperty = DependencyProperty.Register(
        nameof(NotificationManager),
        typeof(INotificationManagerService),
        typeof(NotificationManagerControl),
        new PropertyMetadata(default(INotificationManagerService), NotificationManagerPropertyChanged));
    private static void NotificationManagerPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
    }
    #endregion //PROP NotificationManager

    #region PROP InsertDirection
    public NotificationManagerInsertDirection InsertDirection
    {
        get => (NotificationManagerInsertDirection)GetValue(InsertDirectionProperty);
        set => SetValue(InsertDirectionProperty, value);
    }
    public static readonly DependencyProperty InsertDirectionProperty = DependencyProperty.Register(
        nameof(InsertDirection),
        typeof(NotificationManagerInsertDirection),
        typeof(NotificationManagerControl),
        new PropertyMetadata(default(NotificationManagerInsertDirection), InsertDirectionPropertyChanged));
    private static void InsertDirectionPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
    }
    #endregion //PROP InsertDirection

    /// <summary>
    /// Each check returns early without setting e.Handled, so any press that is ignored here still
    /// reaches the ListBoxItem. The sender must be a ListBoxItem whose DataContext is a
    /// Notification, the press must be the left button, and the notification must allow hiding by
    /// selection.
    /// </summary>
    private void PreviewMouseDownOnNotificationHandler(object sender, MouseButtonEventArgs e)
    {
        if (sender is not ListBoxItem _notificationHolder)
            return;
        if (_notificationHolder.DataContext is not Notification _notification)
            return;

        if (e.ChangedButton != MouseButton.Left)
            return;

        if (!_notification.CanBeHiddenBySelecting)
            return;

        var _hidingCommand = _notification.StartHidingNotificationCommand;
        // The command gets a null parameter, and the CanExecute guard skips Execute when the
        // command refuses.
        if (_hidingCommand.CanExecute(default))
            _hidingCommand.Execute(default);
    }
    #endregion //Properties

}
