/*
 * Picks a DataTemplate for a bound item by walking the Templates list in order and returning the
 * first entry whose type is the item's runtime type, one of its base classes, or an interface it
 * implements; a null item or no match returns no template.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.DataTemplateSelectors;
/// <summary>
/// Selects a DataTemplate depending on the Type of data.
/// </summary>
public class TypeDataTemplateSelector : DataTemplateSelector
{
    public Collection<TypeDataTemplate> Templates { get; } = new Collection<TypeDataTemplate>();

    public override DataTemplate? SelectTemplate(Object item, DependencyObject container)
    {
        if (item == null)
        {
            return null;
        }

        // Order matters: an entry for a base type listed before one for a derived type also wins
        // for items of the derived type.
        return this.Templates.Where(templatePair => IsDerivedOfType(item, templatePair) || ImplementsInterface(item, templatePair))
                             .Select(templatePair => templatePair.Template)
                             .FirstOrDefault();
    }

    private static Boolean IsDerivedOfType(Object item, TypeDataTemplate templatePair)
    {
        return IsDerivedOfType(item.GetType(), templatePair.Type);
    }

    private static Boolean IsDerivedOfType(Type itemType, Type baseType)
    {
        while (true)
        {
            if (itemType == baseType)
            {
                return true;
            }

            if (itemType.BaseType == null)
            {
                return false;
            }

            itemType = itemType.BaseType;
        }
    }

    private static Boolean ImplementsInterface(Object item, TypeDataTemplate templatePair)
    {
        return ImplementsInterface(item.GetType(), templatePair.Type);
    }

    private static Boolean ImplementsInterface(Type itemType, Type baseType)
    {
        // Class types are matched only by the base-class walk above.
        if (!baseType.IsInterface)
            return false;

        return baseType.IsAssignableFrom(itemType);
    }
}
