/*
 * Async request messages that ask a recipient to run a ProfileActionType on one profile within its
 * profile bag. The recipient replies with a bool. The args class carries the action, profile and
 * bag unchanged and read-only.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;

#nullable enable
namespace PelroVan.WPF.Login.Messages.Async;
/// <summary>
/// Through AsyncRequestMessage, a recipient supplies a Task&lt;bool&gt; with Reply and the sender
/// awaits the response.
/// </summary>
public class ProfileCommandMessageAsync : AsyncRequestMessage<bool>, IMessage
{
    public ProfileCommandMessageArgs Arguments { get; }

    public ProfileCommandMessageAsync(ProfileCommandMessageArgs args)
    {
        Arguments = args;
    }
}

#nullable disable
public class ProfileCommandMessageArgs
{
    public ProfileCommandMessageArgs(clsUserProfileBag profileBag, clsUserProfile profile, ProfileActionType command)
    {
        ProfileBag = profileBag;
        Profile = profile;
        Command = command;
    }

    public ProfileActionType Command { get; }
    public clsUserProfile Profile { get; }
    public clsUserProfileBag ProfileBag { get; }
}
