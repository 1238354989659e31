/*
 * Asks a recipient to pick a colour, given a title, a message and a preselected DialogColor. The
 * awaited reply is a RequestColorMessageResult: either a chosen colour or a cancelled marker.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using SiMon_Common.Models;

namespace SiMon_Common.Messages.Async
{
	public class RequestColorMessageAsync : AsyncRequestMessage<RequestColorMessageResult>, IMessage
	{
		public string Title { get; }
		public string Message { get; }
		public DialogColor PreselectedColor { get; }

		public RequestColorMessageAsync(string title, string message, DialogColor preselectedColor) : base()
		{
			Title = title;
			Message = message;
			PreselectedColor = preselectedColor;
		}
	}

	public class RequestColorMessageResult
	{
		/// <summary>
		/// Each access builds a new instance with Cancelled set and SelectedColor left at its
		/// default, so check Cancelled before reading the colour.
		/// </summary>
		public static RequestColorMessageResult CancelledResult => new()
		{
			Cancelled = true
		};

		/// <summary>
		/// Result for a confirmed choice, where Cancelled stays false.
		/// </summary>
		public RequestColorMessageResult(DialogColor resultingColor)
		{
			SelectedColor = resultingColor;
		}

		private RequestColorMessageResult()
		{
		}

		public DialogColor SelectedColor { get; }
		public bool Cancelled { get; private set; }
	}
}
