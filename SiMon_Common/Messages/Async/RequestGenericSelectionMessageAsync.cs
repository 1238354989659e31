/*
 * A selection request over GenericDialogSelectable items. It carries a title, a message, the
 * selectable items, optional preselected items and a flag for multiple choice, and awaits a
 * RequestGenericSelectionMessageResults. The result always exposes a non-null SelectedValues
 * collection. That collection is empty when cancelled, holds one element for a single pick, or is
 * the caller's collection for several.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using SiMon_Common.Models;
using System.Collections.ObjectModel;

namespace SiMon_Common.Messages.Async
{
	public class RequestGenericSelectionMessageAsync : AsyncRequestMessage<RequestGenericSelectionMessageResults>, IMessage
	{
		public RequestGenericSelectionMessageAsync(string title, string message, ObservableCollection<GenericDialogSelectable> selectableItems,
												   ObservableCollection<GenericDialogSelectable>? preselectedItems = null,
												   bool multipleChoicesAllowed = false) : base()
		{
			Title = title;
			Message = message;
			SelectableItems = selectableItems;
			// A null preselection becomes an empty collection, so recipients can iterate it
			// without a null check.
			PreselectedItems = preselectedItems ?? [];
			MultipleChoicesAllowed = multipleChoicesAllowed;
		}

		public string Title { get; }
		public string Message { get; }
		public bool MultipleChoicesAllowed { get; }
		public ObservableCollection<GenericDialogSelectable> SelectableItems { get; }
		public ObservableCollection<GenericDialogSelectable> PreselectedItems { get; }
	}

	public class RequestGenericSelectionMessageResults
	{
		/// <summary>
		/// A new instance is built on each access, with Cancelled true and an empty SelectedValues.
		/// </summary>
		public static RequestGenericSelectionMessageResults CancelledResult => new()
		{
			Cancelled = true
		};

		private RequestGenericSelectionMessageResults()
		{
			SelectedValues = [];
		}

		/// <summary>
		/// Wraps a single pick in a one-element collection, so readers handle single and multiple
		/// choice the same way.
		/// </summary>
		public RequestGenericSelectionMessageResults(GenericDialogSelectable selectedValue)
		{
			SelectedValues = [selectedValue];
		}

		public RequestGenericSelectionMessageResults(ObservableCollection<GenericDialogSelectable> selectedValues)
		{
			// Stores the given collection by reference, so later changes to it show through the
			// result.
			SelectedValues = selectedValues;
		}

		public ObservableCollection<GenericDialogSelectable> SelectedValues { get; }
		public bool Cancelled { get; private set; }
	}
}
