/*
 * A view model for one entry in a reorderable WPF list, turning drag gestures, drops and move
 * commands into events that a listener on this element acts on. DragStarted, DragDelta and
 * DragCompleted are expected in that order: deltas add up in _DragInfo, and once the total offset
 * passes 50, AddToPreview fires at most once per drag. Each drop command reads an
 * OrderableListItem or OrderableListItemGroup from the drag data and raises MergeItems,
 * ReplaceWithPlaceholder or ChangeOrder with this element as target. Subclasses supply display
 * text through GetDisplayValue.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls.Primitives;
using SiMon_Common.Models;
using PelroVan.WPF.Models;
using static System.Math;

namespace PelroVan.WPF.Controls
{
    public partial class OrderableListElement : ObservableObject
    {
        /// <summary>
        /// True only between DragStarted and DragCompleted; DragDelta ignores deltas outside that
        /// window.
        /// </summary>
        private bool _IsBeingDragged = false;
        /// <summary>
        /// Set once AddToPreview has been raised, so later deltas in the same drag do nothing.
        /// </summary>
        private bool _HasBeenPopped = false;
        /// <summary>
        /// Running sum of horizontal and vertical changes for the current drag, cleared in
        /// DragCompleted.
        /// </summary>
        private Point2D _DragInfo = new();

        #region Events

        public event EventHandler? AddToPreview;
        /// <summary>
        /// Each of these events is raised with this element as sender; the drop events carry this
        /// element as target and the dropped element as source.
        /// </summary>
        public event EventHandler<MergeItemsEventArgs>? MergeItems;
        public event EventHandler<ReplaceWithPlaceholderEventArgs>? ReplaceWithPlaceholder;
        public event EventHandler<ChangeOrderEventArgs>? ChangeOrder;
        public event EventHandler<MoveElementEventArgs>? MoveElement;

        #endregion


        #region ObservableProperties

        [ObservableProperty]
        private Guid _Id = Guid.NewGuid();

        [ObservableProperty]
        private bool _AllowDrop = true;

        /// <summary>
        /// Changing OrderValue also notifies DisplayValue, so bindings to the display text refresh
        /// when the order changes.
        /// </summary>
        [ObservableProperty]
        [NotifyPropertyChangedFor(nameof(DisplayValue))]
        private int _OrderValue = 0;

        [ObservableProperty]
        private bool _EnableVerticalDropZones = false;

        [ObservableProperty]
        private bool _ShowDropTargetHitboxes = false;

        [ObservableProperty]
        private bool _DropZoneIsActive = false;

        #endregion

        #region Properties

        /// <summary>
        /// Recomputed on every read through the virtual GetDisplayValue; empty unless a subclass
        /// overrides it.
        /// </summary>
        public string DisplayValue => GetDisplayValue();

        /// <summary>
        /// First three characters of the Id's default dashed form, so different elements can share
        /// a DisplayId.
        /// </summary>
        public string DisplayId => Id.ToString().Substring(0, 3);

		public virtual bool IsUtilityItem { get; }

		#endregion

		#region RelayCommands

		[RelayCommand]
        private void DragStarted()
        {
            _HasBeenPopped = false;
            _IsBeingDragged = true;
        }

        [RelayCommand]
        private void DragDelta(DragDeltaEventArgs args)
        {
            // Deltas that arrive outside a started drag, or after the preview has fired, are
            // ignored.
            if (!_IsBeingDragged) return;
            if (_HasBeenPopped) return;
            if (args is null) return;

            UpdateDragInfo(args);

            // Example: deltas (30, 0) then (0, 45) accumulate to (30, 45), a distance of about
            // 54.1, which passes the threshold and fires the preview.
            if (HasReachedDragThreshold())
            {
                RaiseAddToPreview();
                _HasBeenPopped = true;
            }
        }

        [RelayCommand]
        private void DragCompleted()
        {
            _IsBeingDragged = false;
            _HasBeenPopped = false;
            // Clearing the offset here makes the next drag measure from zero, since DragStarted
            // does not reset it.
            _DragInfo = new Point2D();
        }

        [RelayCommand]
        private void DropItemToMerge(DragEventArgs args)
        {
            if (args is null) return;
            // Marked handled first; set back to false below when nothing usable was dropped, so
            // the drop can continue to other handlers.
            args.Handled = true;

			System.Diagnostics.Trace.TraceInformation("Drop onto item has been completed");

			OrderableListElement? source = null;

            // populate source
            var tempSource = args.Data.GetData(typeof(OrderableListItem));
            if (tempSource is OrderableListItem tempOrderableListItem)
            {
                source = tempOrderableListItem;
            }

            // Checked after the item lookup, so when the data holds a group, the group becomes the
            // source.
            tempSource = args.Data.GetData(typeof(OrderableListItemGroup));
            if (tempSource is OrderableListItemGroup tempOrderableListItemGroup)
            {
                source = tempOrderableListItemGroup;
            }

			// Dropping an element onto itself raises no event.
			if (source is null || source == this)
			{
				// Stops the drop preview from needlessly targeting list items
				args.Handled = false;
			}
			else RaiseMergeItems(this, source);
        }

		[RelayCommand]
		private void DropItemToReplace(DragEventArgs args)
		{
			if (args is null) return;
			args.Handled = true;

			System.Diagnostics.Trace.TraceInformation("Drop onto item has been completed");

			OrderableListElement? source = null;

			// populate source
			var tempSource = args.Data.GetData(typeof(OrderableListItem));
			if (tempSource is OrderableListItem tempOrderableListItem)
			{
				source = tempOrderableListItem;
			}

			tempSource = args.Data.GetData(typeof(OrderableListItemGroup));
			if (tempSource is OrderableListItemGroup tempOrderableListItemGroup)
			{
				source = tempOrderableListItemGroup;
			}

			// Same source lookup and guards as DropItemToMerge; only the raised event differs.
			if (source is null || source == this)
			{
				// Stops the drop preview from needlessly targeting list items
				args.Handled = false;
			}
			else RaiseReplaceWithPlaceholder(this, source);
		}

		[RelayCommand]
		private void DropItemToAddBefore(DragEventArgs args)
		{
			if (args is null) return;
			args.Handled = true;

			System.Diagnostics.Trace.TraceInformation("Drop onto item has been completed");

			OrderableListElement? source = null;

			// populate source
			var tempSource = args.Data.GetData(typeof(OrderableListItem));
			if (tempSource is OrderableListItem tempOrderableListItem)
			{
				source = tempOrderableListItem;
			}

			tempSource = args.Data.GetData(typeof(OrderableListItemGroup));
			if (tempSource is OrderableListItemGroup tempOrderableListItemGroup)
			{
				source = tempOrderableListItemGroup;
			}

			// Asks listeners to place the source before this element.
			if (source is null || source == this)
			{
				// Stops the drop preview from needlessly targeting list items
				args.Handled = false;
			}
			else RaiseChangeOrder(this, source, ChangeOrderDirection.Before);
		}

		[RelayCommand]
		private void DropItemToAddAfter(DragEventArgs args)
		{
			if (args is null) return;
			args.Handled = true;

			System.Diagnostics.Trace.TraceInformation("Drop onto item has been completed");

			OrderableListElement? source = null;

			// populate source
			var tempSource = args.Data.GetData(typeof(OrderableListItem));
			if (tempSource is OrderableListItem tempOrderableListItem)
			{
				source = tempOrderableListItem;
			}

			tempSource = args.Data.GetData(typeof(OrderableListItemGroup));
			if (tempSource is OrderableListItemGroup tempOrderableListItemGroup)
			{
				source = tempOrderableListItemGroup;
			}

			// Asks listeners to place the source after this element.
			if (source is null || source == this)
			{
				// Stops the drop preview from needlessly targeting list items
				args.Handled = false;
			}
			else RaiseChangeOrder(this, source, ChangeOrderDirection.After);
		}

		[RelayCommand]
		private void MoveUp()
		{
			// This element is both sender and moved item; the listener decides what moving up
			// means for the list.
			RaiseMoveElement(this, MovementDirection.Up);
		}

		[RelayCommand]
		private void MoveDown()
		{
			RaiseMoveElement(this, MovementDirection.Down);
		}

		#endregion

		/// <summary>
		/// Overridable; the base only assigns OrderValue, which also refreshes DisplayValue.
		/// </summary>
		public virtual void SetOrderValue(int value)
        {
            OrderValue = value;
		}

		private void UpdateDragInfo(DragDeltaEventArgs args)
        {
	        _DragInfo = _DragInfo.Add(args.HorizontalChange, args.VerticalChange);
        }

        private bool HasReachedDragThreshold()
        {
	        var (x, y) = _DragInfo;
	        // Euclidean distance from the drag start; the comparison is strict, so an offset of
	        // exactly 50 does not trigger the preview.
	        var distance = Sqrt(x * x + y * y);

	        return distance > 50d;
        }
        protected virtual string GetDisplayValue() => string.Empty;
        /// <summary>
        /// Returns the display text so that a list control showing this element without a template
        /// prints it.
        /// </summary>
        public override string ToString()
        {
	        return DisplayValue;
        }

        #region EventRaiseHelpers

        protected void RaiseAddToPreview()
        {
            // The null-conditional invoke means that when there are no subscribers nothing
            // happens.
            AddToPreview?.Invoke(this, EventArgs.Empty);
        }

        protected void RaiseMergeItems(OrderableListElement target, OrderableListElement source)
        {
            // The constructor takes the target first, then the source.
            MergeItems?.Invoke(this, new(target, source));
        }

        protected void RaiseReplaceWithPlaceholder(OrderableListElement target, OrderableListElement source)
        {
            ReplaceWithPlaceholder?.Invoke(this, new(target, source));
        }

        protected void RaiseChangeOrder(OrderableListElement target, OrderableListElement source, ChangeOrderDirection direction)
        {
            ChangeOrder?.Invoke(this, new(target, source, direction));
        }

        protected void RaiseMoveElement(OrderableListElement item, MovementDirection direction)
        {
            MoveElement?.Invoke(this, new(item, direction));
        }
        #endregion EventRaiseHelpers

	}
}
