namespace PelroVan.WPF.Messages
{
	/// <summary>   This requests closing the controls in which the <paramref name="Identifier"> is existing,
	/// like Workers, for example. </summary>
	///
	/// <param name="Identifier">   The identifier of the base control that wants to close. </param>
	///
	/// <seealso cref="Interfaces.IMessage"/>
	public class CloseControlRequestMessage : Interfaces.IMessage
	{
		/// <summary>
		/// The identifier (such as worker ID) of control that wants to close
		/// </summary>
		public string Identifier { get; }

		/// <summary>
		/// Optional reason for closing, for informational/ logggin purposes.
		/// </summary>
		public string CloseReason { get; }

		/// <summary>   This requests closing the controls in which the <paramref name="Identifier"> is existing,
		/// like Workers, for example. </summary>
		///
		/// <param name="Identifier">   The identifier of the base control that wants to close. </param>
		///
		/// <seealso cref="Interfaces.IMessage"/>
		public CloseControlRequestMessage(string identifier, string reason = "")
		{
			// The identifier is stored as given, with no null or empty check. Receivers compare it
			// with their own identifier, such as a worker ID.
			this.Identifier = identifier;
			// An omitted reason is an empty string rather than null.
			this.CloseReason = reason;
		}
	}
}
