/*
 * A string selection request. It carries a title, a message, selectable items, optional
 * preselected items and a flag for multiple choice, and awaits a result listing the chosen
 * strings. SelectedValues is non-null in every result. It is empty when cancelled, has one element
 * for a single pick, or is the caller's list.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using System.Collections.Generic;

namespace SiMon_Common.Messages.Async
{
	public class RequestValueFromSelectionMessageAsync : AsyncRequestMessage<RequestValueFromSelectionMessageResults>, IMessage
	{
		public RequestValueFromSelectionMessageAsync(string title, string message, List<string> selectableItems,
													 List<string>? preselectedItems = null, bool multipleChoicesAllowed = false) : base()
		{
			Title = title;
			Message = message;
			SelectableItems = selectableItems;
			// A null preselection becomes an empty list, so recipients need no null check.
			PreselectedItems = preselectedItems ?? [];
			MultipleChoicesAllowed = multipleChoicesAllowed;
		}

		public string Title { get; }
		public string Message { get; }
		public bool MultipleChoicesAllowed { get; }
		public List<string> SelectableItems { get; }
		public List<string> PreselectedItems { get; }
	}

	public class RequestValueFromSelectionMessageResults
	{
		/// <summary>
		/// A new instance is built on each access, with Cancelled true and an empty SelectedValues.
		/// </summary>
		public static RequestValueFromSelectionMessageResults CancelledResult => new()
		{
			Cancelled = true
		};

		private RequestValueFromSelectionMessageResults()
		{
			SelectedValues = [];
		}

		public RequestValueFromSelectionMessageResults(string selectedValue)
		{
			// Wraps one choice in a single-element list.
			SelectedValues = [selectedValue];
		}

		public RequestValueFromSelectionMessageResults(List<string> selectedValues)
		{
			// Keeps the caller's list by reference.
			SelectedValues = selectedValues;
		}

		public List<string> SelectedValues { get; }
		public bool Cancelled { get; private set; }
	}
}
