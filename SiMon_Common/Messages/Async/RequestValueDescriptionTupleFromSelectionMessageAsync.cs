/*
 * A selection request over (value, description) pairs. It carries a title, a message, the pairs
 * and a flag for multiple choice, and awaits a result holding the chosen pairs. Each result
 * constructor assigns SelectedValues, so readers never see null. The list is empty when cancelled,
 * has one element for a single pick, or is the caller's list.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using System.Collections.Generic;

namespace SiMon_Common.Messages.Async
{
	public class RequestValueDescriptionTupleFromSelectionMessageAsync : AsyncRequestMessage<RequestValueDescriptionTupleFromSelectionMessageResults>, IMessage
	{
		public RequestValueDescriptionTupleFromSelectionMessageAsync(string title, string message, List<(string value, string description)> selectableItems,
																	 bool multipleChoicesAllowed = false) : base()
		{
			Title = title;
			Message = message;
			SelectableItems = selectableItems;
			MultipleChoicesAllowed = multipleChoicesAllowed;
		}

		public string Title { get; }
		public string Message { get; }
		public bool MultipleChoicesAllowed { get; }
		public List<(string value, string description)> SelectableItems { get; }
	}

	public class RequestValueDescriptionTupleFromSelectionMessageResults
	{
		/// <summary>
		/// A new instance is built on each access, with Cancelled true and an empty SelectedValues.
		/// </summary>
		public static RequestValueDescriptionTupleFromSelectionMessageResults CancelledResult => new()
		{
			Cancelled = true
		};

		public List<(string value, string description)> SelectedValues { get; } = [];

		private RequestValueDescriptionTupleFromSelectionMessageResults()
		{
			SelectedValues = [];
		}

		public RequestValueDescriptionTupleFromSelectionMessageResults((string value, string description) selectedValue)
		{
			// Wraps a single pair in a one-element list, so single and multiple choice are read
			// alike.
			SelectedValues = [selectedValue];
		}

		public RequestValueDescriptionTupleFromSelectionMessageResults(List<(string value, string description)> selectedValues)
		{
			// Stores the given list by reference rather than copying it.
			SelectedValues = selectedValues;
		}

		public bool Cancelled { get; private set; }
	}
}
