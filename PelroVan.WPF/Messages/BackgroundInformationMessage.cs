using System;

namespace PelroVan.WPF.Messages
{
	/// <summary>
	/// This message is sent for simple information display on the main window, thus not interrupting the user's workflow.
	/// </summary>
	public class BackgroundInformationMessage : Interfaces.IMessage
	{
		/// <summary>
		/// The message that should be displayed on the main window.
		/// </summary>
		public string Message { get; }

		/// <summary>
		/// If a custom timestamp should be displayed on the main window for the message, you can use this. By default the time at which the message was created is used.
		/// </summary>
		public DateTime Timestamp { get; }

		/// <summary>
		/// Use this class to sent a background information message to the main window.
		/// </summary>
		/// <param name="message"></param>
		/// <param name="timestamp"></param>
		public BackgroundInformationMessage(string message, DateTime timestamp = default)
		{
			this.Message = message;
			// The default DateTime means "not supplied", so passing DateTime.MinValue explicitly
			// is also replaced. The substitute is the local time at construction, not at display.
			this.Timestamp = timestamp == default ? DateTime.Now : timestamp;
		}

	}
}
