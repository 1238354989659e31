/*
 * Wraps elements that carry an order value into observable list entries and groups them so one
 * order value applies to all. Transform copies the element's current order value and keeps the
 * element as the payload. SetOrderValue on an item writes the value back to the payload, and on a
 * group it passes down to each child. A group raises its selection event only when the selected
 * entry is an OrderableListItem.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

using CommunityToolkit.Mvvm.ComponentModel;

using SiMon_Common.Interfaces;

namespace PelroVan.WPF.Controls
{
    public static class OrderableElementExtensions
    {
        public static IEnumerable<OrderableListItem> Transform(this IEnumerable<IOrderableElement> elements)
        {
            // Select is lazy, so each enumeration creates new item instances.
            return elements.Select(Transform);
        }

        public static OrderableListItem Transform(this IOrderableElement element)
        {
            return new OrderableListItem
            {
                OrderValue = element.GetOrderValue(),
                Payload = element
            };
        }
    }

    public class OrderableListGhostItem : OrderableListUtilityItem
    {
        protected override string GetDisplayValue()
        {
            return "Ghost item";
        }
    }

    public partial class OrderableListItem : OrderableListElement
    {
        [ObservableProperty]
        private IOrderableElement? _Payload;

        protected override string GetDisplayValue()
        {
            // For example, order 3 with payload display "Pump" gives "[3] Pump".
            return $"[{OrderValue}] {GetDisplayName()}";
        }

        string GetDisplayName()
        {
            var value = Payload?.DisplayValue;
            // A null payload or a blank display value falls back to DisplayId.
            if(string.IsNullOrWhiteSpace(value))
                return DisplayId;
            return value;
        }

        public override void SetOrderValue(int value)
        {
            base.SetOrderValue(value);
            // Keeps the wrapped element in step with the list entry; with no payload, only the
            // entry changes.
            Payload?.SetOrderValue(value);
        }
    }

    public partial class OrderableListItemGroup : OrderableListElement
    {
        public event EventHandler<OrderableListItemSelectedEventArgs>? OrderableListItemSelected;

        [ObservableProperty]
        private ObservableCollection<OrderableListElement> _Items = [];

        [ObservableProperty]
        private OrderableListElement? _SelectedItem;

        [ObservableProperty]
        private bool _AreItemsVisible;

        /// <summary>
        /// Private, so groups can only be built through CreateGroup.
        /// </summary>
        private OrderableListItemGroup()
        {

        }

        public static OrderableListItemGroup CreateGroup(int orderValue, IEnumerable<OrderableListItem> items)
        {
            var group = new OrderableListItemGroup()
            {
                OrderValue = orderValue,
                AreItemsVisible = true,
            };

            // Children keep their own order values here; they are only aligned to the group by a
            // later SetOrderValue.
            foreach (var item in items)
            {
                group.Items.Add(item);
            }

            return group;
        }


        protected override string GetDisplayValue()
        {
            return $"[{OrderValue}] Group";
        }

        public override void SetOrderValue(int value)
        {
            base.SetOrderValue(value);

            // Every child gets the group's value, so setting 5 shows "[5] …" on each item.
            foreach (var item in Items)
            {
                item.SetOrderValue(value);
            }
        }

        partial void OnSelectedItemChanged(OrderableListElement? value)
        {
            // A null selection or a non-item entry, such as a nested group, raises no event.
            if (value is not OrderableListItem item)
                return;

            OrderableListItemSelected?.Invoke(this, new OrderableListItemSelectedEventArgs(item));
        }
    }

    public class OrderableListItemSelectedEventArgs : EventArgs
    {
        public OrderableListItemSelectedEventArgs(OrderableListItem item)
        {
            Item = item;
        }

        public OrderableListItem Item { get; }
    }
}
