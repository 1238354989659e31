/*
 * Offers a list of strings under a title and message and awaits a single chosen string. The reply
 * is either a selected value or a cancelled marker.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using System.Collections.Generic;

namespace SiMon_Common.Messages.Async
{
	public class RequestSimpleSelectionMessageAsync : AsyncRequestMessage<RequestSimpleSelectionMessageResults>, IMessage
	{
		public RequestSimpleSelectionMessageAsync(string title, string message, List<string> selectableItems) : base()
		{
			Title = title;
			Message = message;
			SelectableItems = selectableItems;
		}

		public string Title { get; }
		public string Message { get; }
		/// <summary>
		/// The constructor never assigns this property, so it is always false.
		/// </summary>
		public bool MultipleChoicesAllowed { get; }
		public List<string> SelectableItems { get; }
	}

	public class RequestSimpleSelectionMessageResults
	{
		/// <summary>
		/// A new instance is built on each access. SelectedValue is an empty string here, so an
		/// empty value alone does not mean cancellation; check Cancelled.
		/// </summary>
		public static RequestSimpleSelectionMessageResults CancelledResult => new()
		{
			Cancelled = true
		};

		private RequestSimpleSelectionMessageResults()
		{
			SelectedValue = string.Empty;
		}

		public RequestSimpleSelectionMessageResults(string selectedValue)
		{
			SelectedValue = selectedValue;
		}

		public string SelectedValue { get; }
		public bool Cancelled { get; private set; }
	}
}
