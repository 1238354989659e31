/*
 * Request carrying the clsUserProfile of a login attempt; a handler replies with a bool that the
 * sender reads from Response.
 */
namespace SiMon_Common.Messages
{
    using CommunityToolkit.Mvvm.Messaging.Messages;

    using SiMon_Classes;
    using SiMon_Common.Interfaces;

    public class RegisterUserLoginAttemptMessage : RequestMessage<bool>, IMessage
    {
        public RegisterUserLoginAttemptMessage(clsUserProfile profile)
        {
            this.Profile = profile;
        }

        public clsUserProfile Profile { get; }
    }
}
