/*
 * Busy notice with optional text, a global flag and a local identifier; cancellation stays off
 * until SetCancellable supplies an action.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    public class BusyMessage : IMessage
    {
        public System.Guid ID { get; }

        public bool IsBusy { get; }

        public string Message { get; }

        public bool IsGlobalBusy { get; }

        public bool CanBeCancelled { get; private set; }

        public string LocalIdentifier { get; }

        public System.Action CancelAction { get; private set; }

        public BusyMessage(bool isBusy, string message = "", bool globalBusy = false, string localID = "")
        {
            // A new Guid per instance keeps IDs distinct even when the arguments are identical.
            this.ID = System.Guid.NewGuid();
            this.IsBusy = isBusy;
            this.Message = message;

            this.IsGlobalBusy = globalBusy;
            this.LocalIdentifier = localID;
        }

        /// <summary>
        /// Once called, CanBeCancelled stays true; calling it again only replaces CancelAction.
        /// </summary>
        public void SetCancellable(System.Action cancelAction)
        {
            this.CanBeCancelled = true;
            this.CancelAction = cancelAction;
        }
    }
}
