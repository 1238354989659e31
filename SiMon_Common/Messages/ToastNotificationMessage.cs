/*
 * Carries only a toast text; unlike ToastMessage, it has no show or hide flag.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    public class ToastNotificationMessage : IMessage
    {
        public ToastNotificationMessage(string message)
        {
            this.Message = message;
        }

        public string Message { get; }
    }
}
