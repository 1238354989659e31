/*
 * Synchronous request passing a clsUserProfile; the recipient replies with a bool, which the
 * sender reads from Response.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;
using SiMon_Classes;

namespace PelroVan.WPF.Messages;

public class RegisterUserLoginAttemptMessage : RequestMessage<bool>, IMessage
{
    public clsUserProfile Profile { get; }

    public RegisterUserLoginAttemptMessage(clsUserProfile profile)
    {
        Profile = profile;
    }
}
