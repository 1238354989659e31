/*
 * Record wrapping the UserLoginAttemptMessage that belongs to a selected host online profile.
 */
namespace SiMon_Common.Messages
{
    public record HostOnlineProfileHasBeenSelectedMessage
    {
        public HostOnlineProfileHasBeenSelectedMessage(UserLoginAttemptMessage LoginAttempt)
        {
            this.LoginAttempt = LoginAttempt;
        }

        public UserLoginAttemptMessage LoginAttempt { get; init; }
    }
}
