/*
 * Options for showing a notification; Default and Headerless build a fresh instance on every
 * access, so changing one never affects another caller.
 */
namespace SiMon_Common.Services.Notifications;

public class NotificationArgs
{
    public static NotificationArgs Default => new NotificationArgs
    {
        ShowHeader = true
    };

    public static NotificationArgs Headerless => new NotificationArgs
    {
        ShowHeader = false
    };

    public bool ShowHeader { get; set; } = true;
}
