/*
 * Depth-first search of the visual tree below an element for the first descendant of type T; each
 * child is tested before its own subtree, and null means none was found.
 */
using System.Windows;
using System.Windows.Media;

namespace PelroVan.WPF.Extensions;
public static class DependencyObjectExtensions
{
    public static T? GetChildOfType<T>(this DependencyObject depObj)
          where T : DependencyObject
    {
        if (depObj == null)
            return null;

        for (System.Int32 i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
        {
            DependencyObject child = VisualTreeHelper.GetChild(depObj, i);

            T? result = (child as T) ?? GetChildOfType<T>(child);

            if (result != null)
                return result;
        }
        return null;
    }
}
