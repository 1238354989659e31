/*
 * Observable state for progress notifications: finished, success and indetermined flags, plus a
 * progress value on the determined type that its controller clamps to 0–100.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace SiMon_Common.Services.Notifications;

public partial class ProgressNotification : Notification
{
    [ObservableProperty] private bool _HasFinished;
    [ObservableProperty] private bool _Success;
    [ObservableProperty] private bool _IsIndetermined;
}

public class IndeterminedProgressNotification : ProgressNotification;

public partial class DeterminedProgressNotification : ProgressNotification
{
    [ObservableProperty] private double _CurrentProgress;
}
