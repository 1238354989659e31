/*
 * Renumbers list elements' order values in place. AdjustAutomatically numbers elements 1, 2, 3…
 * and skips utility items. It stops at the first group still at DefaultPriority, so that group and
 * everything after it keep their values. AdjustByRespectingTheNextElement keeps the first
 * element's value. It raises each later element only as far as needed to stay above its
 * predecessor.
 */
using System.Collections.Generic;

namespace PelroVan.WPF.Controls;

public static class OrderAdjuster
{
    public static void AdjustAutomatically(IList<OrderableListElement> elements)
    {
        int currentIndex = 1;
        int elementCount = elements.Count;

        for (int i = 0; i < elementCount; i++)
        {
            OrderableListElement currentElement = elements[i];

            if (currentElement.IsUtilityItem)
                continue;

            if (currentElement is OrderableListItemGroup itemGroup 
                && itemGroup.OrderValue == OrderListConstants.DefaultPriority)
                break;

            currentElement.SetOrderValue(currentIndex);
            currentIndex++;
        }
    }

    public static void AdjustByRespectingTheNextElement(IList<OrderableListElement> elements)
    {
        int currentElementOrder = 1;
        int elementCount = elements.Count;

        for (int i = 0; i < elementCount; i++)
        {
            OrderableListElement currentElement = elements[i];
            int currentOrderValue = currentElement.OrderValue;

            if (i == 0)
            {
                // The first element becomes the anchor and is never changed.
                currentElementOrder = currentElement.OrderValue;
                continue;
            }

            OrderableListElement nextElement = i + 1 < elementCount 
                ? elements[i + 1]
                : null;

            if (nextElement is null)
            {
                // The last element is raised only if it is not already above its predecessor.
                if (currentOrderValue <= currentElementOrder)
                    currentElement.SetOrderValue(currentElementOrder + 1);

                break;
            }

            int nextOrderValue = nextElement.OrderValue;

            // Example: predecessor 3, current 5, next 4 gives current 4. The check below reads the
            // cached 5, so it leaves that value alone.
            if (currentOrderValue >= nextOrderValue)
            {
                currentElement.SetOrderValue(currentElementOrder + 1);
            }

            if (currentOrderValue <= currentElementOrder)
            {
                currentElement.SetOrderValue(currentElementOrder + 1);
            }

            currentElementOrder = currentElement.OrderValue;
        }
    }
}
