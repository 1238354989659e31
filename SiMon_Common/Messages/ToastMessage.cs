/*
 * Toggles a toast: Show says whether to display it, and Message is its text, empty by default.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    public class ToastMessage : IMessage
    {
        public ToastMessage(bool show, string message = "")
        {
            this.Show = show;
            this.Message = message;
        }

        public bool Show { get; }

        public string Message { get; }
    }
}
