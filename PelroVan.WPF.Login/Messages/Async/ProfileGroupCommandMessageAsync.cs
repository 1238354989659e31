/*
 * Async request messages that ask a recipient to run a ProfileGroupActionType on a whole profile
 * bag and reply with a bool. Unlike the per-profile message, the args hold no single profile, only
 * the bag and the action.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;

#nullable enable
namespace PelroVan.WPF.Login.Messages.Async;
public class ProfileGroupCommandMessageAsync : AsyncRequestMessage<bool>, IMessage
{
    public ProfileGroupCommandMessageArgs Arguments { get; }

    public ProfileGroupCommandMessageAsync(ProfileGroupCommandMessageArgs args)
    {
        Arguments = args;
    }
}

#nullable disable
public class ProfileGroupCommandMessageArgs
{
    public ProfileGroupCommandMessageArgs(clsUserProfileBag profileBag, ProfileGroupActionType command)
    {
        ProfileBag = profileBag;
        Command = command;
    }

    public ProfileGroupActionType Command { get; }
    public clsUserProfileBag ProfileBag { get; }
}
