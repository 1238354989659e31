namespace PelroVan.WPF.Messages
{
	/// <summary>
	/// This message should be sent when a (popup) window that is overlaid over a <see cref="UserControl" /> should close without further action.<br />
	/// An example of such a window wouuld be a window that lets the user input a name or anything else, when the user should be able to cancel without doing anything.
	/// This behaviour is used to enable closing a window throug MVVM through communication with a <see cref="Messaging.WeakReferenceMessenger" />
	/// </summary>
	public class CloseLocalWindowMessage : Interfaces.IMessage
	{
		/// <summary>
		/// HasPayload separates a plain close from one that carries a result back to whoever
		/// listens.
		/// </summary>
		public bool HasPayload { get; }
		public object Payload { get; }

		/// <summary>
		/// This message should be sent when a (popup) window that is overlaid over a <see cref="UserControl" /> should close without further action.<br />
		/// An example of such a window wouuld be a window that lets the user input a name or anything else, when the user should be able to cancel without doing anything.<br />
		/// This behaviour is used to enable closing a window throug MVVM through communication with a <see cref="Messaging.WeakReferenceMessenger" />
		/// </summary>
		public CloseLocalWindowMessage()
		{
			// Payload stays null here.
			this.HasPayload = false;
		}

		/// <summary>
		/// This message should be sent when a (popup) window that is overlaid over a <see cref="UserControl" /> should close without further action.<br />
		/// An example of such a window wouuld be a window that lets the user input a name or anything else, when the user should be able to cancel without doing anything.<br />
		/// This behaviour is used to enable closing a window throug MVVM through communication with a <see cref="Messaging.WeakReferenceMessenger" />
		/// <param name="payload">Any payload that should be sent along the message.</param>
		/// </summary>
		public CloseLocalWindowMessage(object payload)
		{
			// A null payload gives the same state as the parameterless constructor. So a true
			// HasPayload always means Payload is non-null, and receivers can test the flag alone.
			this.HasPayload = payload != null;
			this.Payload = payload;
		}
	}

}
