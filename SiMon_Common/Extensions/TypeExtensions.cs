/*
 * Reflection helpers: look up a public property's type by name, and strip the generic arity suffix
 * from a type's short or full name.
 */
using System.Diagnostics.CodeAnalysis;
using System.Reflection;

namespace SiMon_Common.Extensions;

public static class TypeExtensions
{
  public static Type? TypeOfProperty(this Type type, string propertyName)
  {
    // GetProperty finds only public properties and throws AmbiguousMatchException if several share
    // the name; a missing property returns null.
    var propertyInfo = type.GetProperty(propertyName);

    if (null == propertyInfo)
      return null;

    return propertyInfo.PropertyType;
  }

  public static string GetNameWithoutGenericArity(this Type t)
  {
    string name = t.Name;
    int index = name.IndexOf('`');
    // Example: 'List`1' becomes 'List'; a name without a backtick is returned unchanged.
    return index == -1 ? name : name.Substring(0, index);
  }

  public static string GetFullNameWithoutGenericArity(this Type t)
  {
    string fullName = t.FullName!;
    int index = fullName.IndexOf('`');
    // For a constructed type, cutting at the first backtick also drops the argument list, so
    // List<int> gives 'System.Collections.Generic.List'.
    return index == -1 ? fullName : fullName.Substring(0, index);
  }
}
