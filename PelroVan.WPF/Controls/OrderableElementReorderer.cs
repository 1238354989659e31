using System;
using System.Collections.Generic;
using System.Linq;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Provides functionality for regrouping OrderableListElements
    /// by their order value.
    /// </summary>
    public static class OrderableElementReorderer
    {
        /// <summary>
        /// Groups items and item groups by their order value. Single elements are kept
        /// (groups with one item are unwrapped); elements sharing an order value are merged into a group.
        /// </summary>
        /// <param name="elements">The collection of elements to reorder</param>
        /// <returns>Reordered collection sorted by order value</returns>
        public static IEnumerable<OrderableListElement> ReorderElements(IEnumerable<OrderableListElement> elements)
        {
            // The input is materialized so the source is enumerated only once.
            var elementList = elements.ToList();
            var regroupedItems = new List<OrderableListElement>();

            // Elements that are neither an item nor a group are left out of the result entirely.
            // GroupBy keeps keys in the order they first appear, and the final sort fixes the
            // order.
            var groupedElements = elementList.Where(x => x is OrderableListItem || x is OrderableListItemGroup)
                .GroupBy(x => x.OrderValue);

            foreach (var group in groupedElements)
            {
                var currentOrderValue = group.Key;
                var groupElements = group.ToList();

                if (groupElements.Count == 0)
                {
                    continue;
                }

                // Handle single items
                if (groupElements.Count == 1)
                {
                    ReorderSingleItem(regroupedItems, currentOrderValue, groupElements[0]);
                }
                else
                {
                    // Handle multiple items - merge all into one group
                    ReorderMultipleItems(regroupedItems, currentOrderValue, groupElements);
                }
            }

            // Sort by order value for final result
            return regroupedItems.OrderBy(x => x.OrderValue);
        }

        /// <summary>
        /// Handles reordering of a single item at a given order value
        /// </summary>
        private static void ReorderSingleItem(List<OrderableListElement> regroupedItems, int orderValue, OrderableListElement singleItem)
        {
            if (singleItem is OrderableListItem item)
            {
                regroupedItems.Add(item);
            }
            else if (singleItem is OrderableListItemGroup group)
            {
                var items = group.Items.OfType<OrderableListItem>().ToList();
                // A group with no items is dropped rather than kept as an empty group.
                if (items.Count == 0) return;

                if (items.Count == 1)
                {
                    regroupedItems.Add(items[0]);
                }
                else
                {
                    var newGroup = OrderableListItemGroup.CreateGroup(orderValue, items);
                    // Rebuilding a lone group keeps its expanded or collapsed state.
                    newGroup.AreItemsVisible = group.AreItemsVisible;
                    regroupedItems.Add(newGroup);
                }
            }
        }

        /// <summary>
        /// Handles reordering of multiple items at the same order value
        /// </summary>
        private static void ReorderMultipleItems(List<OrderableListElement> regroupedItems, int currentOrderValue, List<OrderableListElement> groupElements)
        {
            // The caller only passes lists with more than one element. A single element would
            // otherwise become a one-item group.
            if (groupElements.Count <= 1) return;

            var allItems = new List<OrderableListItem>();

            foreach (OrderableListElement element in groupElements)
            {
                if (element is OrderableListItem item)
                {
                    allItems.Add(item);
                }
                else if (element is OrderableListItemGroup group)
                {
                    // Only direct OrderableListItem children are taken. A group nested inside a
                    // group is not unpacked, so its items are lost.
                    allItems.AddRange(group.Items.OfType<OrderableListItem>());
                }
            }

            // The merged group does not copy AreItemsVisible from any source group. For example,
            // an item at 3 plus a two-item group at 3 becomes one three-item group at 3, using the
            // group's default visibility.
            var groupedItem = OrderableListItemGroup.CreateGroup(currentOrderValue, allItems);
            regroupedItems.Add(groupedItem);
        }
    }
}
