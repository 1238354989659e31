namespace PelroVan.WPF.Messages
{
	/// <summary>
	/// This message should be sent, in order to cancel an ongoing, <see href="BusyMessage">cancellable</see> activity.
	/// </summary>
	public class BusyCancelMessage : SiMon_Common.Interfaces.IMessage
	{
		/// <summary>
		/// The message carries no data; it only signals that cancellation was requested.
		/// </summary>
		public BusyCancelMessage()
		{}
	}
}
