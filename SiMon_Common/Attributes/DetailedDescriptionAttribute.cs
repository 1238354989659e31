/*
 * Defines an attribute that carries a longer description text for any target, and an enum
 * extension that reads it through the shared attribute lookup, falling back to a caller-supplied
 * default.
 */
using SiMon_Common.Extensions;

namespace SiMon_Common.Attributes
{
    [AttributeUsage(AttributeTargets.All)]
    public class DetailDescriptionAttribute : Attribute
    {
        public DetailDescriptionAttribute(string description) => Description = description;

        public string Description { get; }
    }

    public static class DetailDescriptionAttributeExtensions
    {
        public static string GetDetailDescription(this Enum enumeration, string defaultValue = "")
        {
            // The trailing ?? turns a null lookup result into defaultValue as well.
            return enumeration.GetAttributeValue<DetailDescriptionAttribute, string>(x => x.Description, defaultValue) ?? defaultValue;
        }
    }
}
