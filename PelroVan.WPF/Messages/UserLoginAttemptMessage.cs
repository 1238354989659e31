/*
 * Reports the outcome of a login attempt: success, the resulting socket, the profile, the startup
 * schema, the XAML tag, the theme and a failure reason.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages;

public class UserLoginAttemptMessage : IMessage
{
    public bool WasSuccessful { get; private set; }
    public IWebsocket? ResultingSocket { get; private set; }
    public clsUserProfile? Profile { get; private set; }
    public string? StartupSchema { get; private set; }
    public string? UserXamlTag { get; private set; }
    public CurrentAppTheme AppTheme { get; private set; }
    public UnsuccessfulHostRequestReason UnsuccessfulHostRequestReason { get; private set; }

    private UserLoginAttemptMessage()
    {
    }

    /// <summary>
    /// Left-out arguments give a null socket, empty strings for the schema and tag, and the
    /// Investigations theme; UnsuccessfulHostRequestReason is not set here and keeps its default.
    /// </summary>
    public UserLoginAttemptMessage(clsUserProfile? profile, bool successful,
        IWebsocket? socket = null,
        string? startupSchema = "",
        string? userXamlTag = "",
        CurrentAppTheme theme = CurrentAppTheme.Investigations)
    {
        Profile = profile;
        WasSuccessful = successful;
        ResultingSocket = socket;
        StartupSchema = startupSchema;
        UserXamlTag = userXamlTag;
        AppTheme = theme;
    }

    /// <summary>
    /// The private setters let this initializer fill the failure fields; unlike the constructor, it
    /// leaves StartupSchema and UserXamlTag null and AppTheme at its default.
    /// </summary>
    public static UserLoginAttemptMessage UnsuccessfulLogin(clsUserProfile profile, UnsuccessfulHostRequestReason reason) => new()
    {
        Profile = profile,
        WasSuccessful = false,
        UnsuccessfulHostRequestReason = reason
    };
}
