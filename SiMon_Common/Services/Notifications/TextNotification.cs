using CommunityToolkit.Mvvm.ComponentModel;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Represents a notification which the user can't interact with and which is meant to interrupt their work
/// as rarely as possible.
/// </summary>
public partial class TextNotification : Notification
{
    /// <summary>
    /// The generated property raises change notification, so views bound to it update when it
    /// changes.
    /// </summary>
    [ObservableProperty] private bool _ShowIcon;
}
