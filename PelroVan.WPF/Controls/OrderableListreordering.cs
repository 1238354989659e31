/*
 * Event argument types carry the elements involved in moving, reordering and merging entries of an
 * orderable list. A static merger combines two of those elements into one. Merging first flattens
 * the source into plain items: a single item yields itself and a group yields its items. A target
 * item becomes a new group holding it and the source items sorted by DisplayValue. A target group
 * has the source items appended in place. Both paths keep the target's OrderValue, and an empty
 * source or a target of another type returns the target unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PelroVan.WPF.Controls;
public class MoveElementEventArgs : EventArgs
{
    public OrderableListElement Item { get; }
    public MovementDirection Direction { get; }

    public MoveElementEventArgs(OrderableListElement item, MovementDirection direction)
    {
        Item = item;
        Direction = direction;
    }
}

public class ChangeOrderEventArgs : EventArgs
{
    public OrderableListElement Source { get; }
    public OrderableListElement Target { get; }
    public ChangeOrderDirection Direction { get; }

    /// <summary>
    /// Target comes before source in the parameter list, the reverse of the property order, so
    /// callers must pass them in this order.
    /// </summary>
    public ChangeOrderEventArgs(OrderableListElement target, OrderableListElement source, ChangeOrderDirection direction)
    {
        Source = source;
        Direction = direction;
        Target = target;
    }
}

public class MergeItemsEventArgs : EventArgs
{
    public OrderableListElement Source { get; }
    public OrderableListElement Target { get; }

    /// <summary>
    /// Same target-then-source parameter order as ChangeOrderEventArgs.
    /// </summary>
    public MergeItemsEventArgs(OrderableListElement target, OrderableListElement source)
    {
        Source = source;
        Target = target;
    }
}

public static class OrderableElementMerger
{
    public static OrderableListElement MergeElements(OrderableListElement target, OrderableListElement source)
    {
        if (target is OrderableListItem _targetItem)
        {
            var _sourceItems = GetItemsFromListElement(source);
            if (_sourceItems.Count == 0)
                return target;
            return MergeElements(_targetItem, _sourceItems);
        }
        if (target is OrderableListItemGroup _targetItemGroup)
        {
            var _sourceItems = GetItemsFromListElement(source);
            if (_sourceItems.Count == 0)
                return target;
            return MergeElements(_targetItemGroup, _sourceItems);
        }
        // Element types other than items and groups are returned unmerged.
        return target;
    }

    private static OrderableListElement MergeElements(OrderableListItem target, List<OrderableListItem> sourceItems)
    {
        if (sourceItems.Count == 0)
            return target;

        int _orderValue = target.OrderValue;
        // Target first, then the source items. OrderBy is stable, so items with equal DisplayValue
        // keep this order. For example, target "B" with sources "C" and "A" gives a group ordered
        // A, B, C.
        List<OrderableListItem> _groupedItems = [target, .. sourceItems];
        var _orderedItems = _groupedItems.OrderBy(x => x.DisplayValue);

        var _newGroup = OrderableListItemGroup.CreateGroup(_orderValue, _orderedItems);
        _newGroup.SetOrderValue(_orderValue);

        return _newGroup;
    }
    private static OrderableListItemGroup MergeElements(OrderableListItemGroup target, List<OrderableListItem> sourceItems)
    {
        if (sourceItems.Count == 0)
            return target;

        int _orderValue = target.OrderValue;
        foreach (var item in sourceItems)
        {
            // Each moved item takes the group's OrderValue so all members share the group's
            // position. Items are appended unsorted, unlike the new-group path.
            item.OrderValue = _orderValue;
            target.Items.Add(item);
        }

        return target;
    }

    private static List<OrderableListItem> GetItemsFromListElement(OrderableListElement item)
    {
        List<OrderableListItem> _result = [];

        switch (item)
        {
            case OrderableListItem _item:
                _result.Add(_item);
                break;
            case OrderableListItemGroup _itemGroup:
                // OfType keeps only OrderableListItem entries. A group without any yields an empty
                // list, which the callers treat as nothing to merge.
                _result.AddRange(_itemGroup.Items.OfType<OrderableListItem>());
                break;

            // Null and other element types match no pattern case and yield an empty list.
            default:
                break;
        }

        return _result;
    }
}
