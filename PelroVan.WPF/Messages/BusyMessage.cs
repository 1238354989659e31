using System;

namespace PelroVan.WPF.Messages
{
	/// <summary>
	/// This class should be sent to the messenger if a UI element (or the whole application) is busy, and will show a busy indicator.
	/// </summary>
	public class BusyMessage : Interfaces.IMessage
	{
		/// <summary>
		/// The unique identifier of the busy message.
		/// </summary>
		public Guid ID { get; }

		/// <summary>
		/// Whether to show or hide the busy indicator.
		/// </summary>
		public bool IsBusy { get; }

		/// <summary>
		/// The message to be displayed in the busy indicator.
		/// </summary>
		public string Message { get; }

		/// <summary>
		/// Whether the busy indicator visual should affect the whole window.
		/// </summary>
		public bool IsGlobalBusy { get; }

		/// <summary>
		/// The identifier of the local UI element the busy indicator applies to.
		/// </summary>
		public string LocalIdentifier { get; }

		/// <summary>
		/// Whether the busy message is cancellable. <br />
		/// You can set the cancellation action by calling method <see cref="SetCancellable(Action)"/>.
		/// </summary>
		public bool CanBeCancelled { get; private set; }

		/// <summary>
		/// The action used to cancel the current activity, if it has been marked as <see cref="CanBeCancelled"/>, using <see cref="SetCancellable(Action)" />.<br />
		/// The subscribers of this message should check if their activity has been marked as cancellable and if so, implement an action that cancels this activity.
		/// </summary>
		public Action CancelAction { get; private set; }

		/// <summary>
		/// Use this class to show a busy indicator in the UI, if the application is busy.
		/// </summary>
		/// <param name="isBusy"></param>
		/// <param name="message"></param>
		/// <param name="globalBusy"></param>
		/// <param name="localID"></param>
		public BusyMessage(bool isBusy, string message = "", bool globalBusy = false, string localID = "")
		{
			// A fresh Guid is made per instance, so a later hide message never shares the ID of
			// the show message it answers.
			this.ID = Guid.NewGuid();
			this.IsBusy = isBusy;
			this.Message = message;
			this.IsGlobalBusy = globalBusy;
			// An omitted localID is an empty string, not null.
			this.LocalIdentifier = localID;
		}

		/// <summary>
		/// Supply an action for this BusyMessage, which will enable the subscribers to act on a <see cref="Messages.BusyCancelMessage" />
		/// </summary>
		/// <param name="cancelAction"></param>
		public void SetCancellable(Action cancelAction)
		{
			// Call this before sending, since every subscriber receives this same instance.
			// Passing null still sets CanBeCancelled to true while CancelAction stays null, so
			// check the action before invoking it.
			this.CanBeCancelled = true;
			this.CancelAction = cancelAction;
		}

	}
}
