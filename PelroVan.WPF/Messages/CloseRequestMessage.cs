namespace PelroVan.WPF.Messages
{
	/// <summary>
	/// This message is sent when the main application window should close.<br />
	/// This is intended for feedback that can be gathered in custom applications, for example - the application should, however always close as well, with or without this feedback.
	/// </summary>
	public class CloseRequestMessage : Interfaces.IMessage
	{
		/// <summary>
		/// The reason explaining why the application should close.
		/// </summary>
		public string CloseReason { get; set; }


		/// <summary>
		/// This message is sent when the main application window should close.<br />
		/// This is intended for feedback that can be gathered in custom applications, for example - the application should, however always close as well, with or without this feedback.
		/// </summary>
		/// <param name="reason">The reason the application should close</param>
		public CloseRequestMessage(string reason = "")
		{
			// CloseReason has a public setter, so any receiver holding this shared instance can
			// change it after sending. An omitted reason is an empty string.
			this.CloseReason = reason;
		}

	}
}
