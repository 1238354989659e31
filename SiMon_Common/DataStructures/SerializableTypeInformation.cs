/*
 * Turns a Type into three plain properties that JSON can carry (a generic flag, a base name and
 * the argument full names) and back again. CreateFromType writes a generic type as its name plus
 * an open suffix such as "<,>". GetType turns that suffix back into a backtick arity by counting
 * commas, resolves the name, and then builds the constructed type from the argument names.
 */
using SiMon_Common.Extensions;
using System.Text.Json.Serialization;

namespace SiMon_Common.DataStructures;

[JsonSerializable( typeof( SerializableTypeInformation ), GenerationMode = JsonSourceGenerationMode.Serialization )]
public class SerializableTypeInformation
{
  /// <summary>
  /// For generic types, BaseType gets an open suffix, e.g. a Dictionary with two arguments gives
  /// "System.Collections.Generic.Dictionary&lt;,&gt;".
  /// </summary>
  public static SerializableTypeInformation CreateFromType( Type type )
  {
    var typeInformation = new SerializableTypeInformation();

    if (!type.IsGenericType)
    {
      typeInformation.HasGenericType = false;
      typeInformation.BaseType = type.FullName!;

      return typeInformation;
    }

    var genericArguments = type.GenericTypeArguments;
    // Commas = argument count minus one: one argument gives "<>", two give "<,>".
    var genericPartition = "<" + new string( ',', Math.Max( genericArguments.Length - 1, 0 ) ) + ">";
    typeInformation.HasGenericType = true;
    typeInformation.BaseType = type.GetFullNameWithoutGenericArity() + genericPartition;
    typeInformation.GenericTypes = genericArguments.Select( x => x.FullName! ).ToArray();

    return typeInformation;
  }

  public static Type GetType( SerializableTypeInformation typeInformation )
  {
    // Throws InvalidOperationException when BaseType cannot be resolved.
    var baseTypeName = typeInformation.BaseType;
    var genericStart = baseTypeName.IndexOf( '<' );
    // When the flag is set but BaseType has no '<', the name is passed to Type.GetType unchanged.
    if (typeInformation.HasGenericType && genericStart >= 0)
    {
      // Example: "System.Collections.Generic.Dictionary<,>" has one comma, so it becomes
      // "System.Collections.Generic.Dictionary`2".
      baseTypeName = baseTypeName[..genericStart] + "`" + (baseTypeName[genericStart..].Count( c => c == ',' ) + 1);
    }
    var result = Type.GetType( baseTypeName ) ?? throw new InvalidOperationException( $"Failed to build type from {typeInformation.BaseType}" );

    if (typeInformation.HasGenericType)
    {
      // Argument names that Type.GetType cannot resolve are dropped before MakeGenericType is
      // called.
      var genericTypes = typeInformation.GenericTypes.Select( Type.GetType ).Where( x => x is not null ).ToArray()!;
      result = result.MakeGenericType( genericTypes );
    }

    return result;
  }

  public bool HasGenericType
  {
    get;
    set;
  }

  public string BaseType
  {
    get;
    set;
  } = string.Empty;

  public string[] GenericTypes
  {
    get;
    set;
  } = Array.Empty<string>();
}
