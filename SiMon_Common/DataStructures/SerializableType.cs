/*
 * Stores a System.Type as plain strings so it can be written as JSON: a base type name, a generic
 * flag and the full names of the generic arguments. The Type property rebuilds the runtime type
 * from those strings on every read. Equality, hashing and the implicit conversion therefore all
 * re-resolve names each time. Only generic definitions whose base name contains a key of the
 * supported table can be rebuilt. A name that fails to resolve yields null, in some cases with a
 * trace warning.
 */
using System.Diagnostics;
using System.Text.RegularExpressions;
using System.Text.Json.Serialization;

namespace SiMon_Common.DataStructures;

[JsonSerializable( typeof( SerializableType ), GenerationMode = JsonSourceGenerationMode.Serialization )]
public sealed partial class SerializableType : IEquatable<SerializableType>
{
  /// <summary>
  /// Add support for simple dictionary, list, ? types.
  /// The 'vanilla' System.Type is not directly serializable.
  /// </summary>
  private static readonly Dictionary<string, Type> _SupportedGenericTypes = new()
  {
    { "System.Nullable" , typeof(Nullable<>)},
    { "System.Collections.Generic.List", typeof(List<>) },
    { "System.Collections.Generic.Dictionary", typeof(Dictionary<,>) },
  };

  /// <summary>
  /// Not cached: each access reruns CreateTypeFromProperties, and the result is null whenever the
  /// stored names do not resolve.
  /// </summary>
  [JsonIgnore]
  public Type? Type => CreateTypeFromProperties();

  [JsonPropertyName("HasGenericTypes")]
  public bool HasGenericType
  {
    get;
    set;
  }

  [JsonPropertyName("BaseType")]
  public string BaseType
  {
    get;
    set;
  } = string.Empty;

  [JsonPropertyName( "GenericTypes" )]
  public string[] GenericTypes
  {
    get;
    set;
  } = Array.Empty<string>();

  public SerializableType() { }

  public SerializableType( Type t )
  {
    SetPropertiesFromType( t );
  }

  public static implicit operator Type?( SerializableType serializableType )
  {
    if (serializableType.Type is null)
      return null;

    return serializableType.Type ?? throw new InvalidOperationException();
  }

  public static implicit operator SerializableType( Type t )
  {
    return new SerializableType( t );
  }

  /// <summary>
  /// Two nulls are equal; otherwise the rebuilt types are compared, so two instances whose names
  /// both fail to resolve also compare equal, since null == null.
  /// </summary>
  public static bool operator ==( SerializableType? a, SerializableType? b )
  {
    if (a is null && b is null)
      return true;

    if (a is null || b is null)
      return false;

    return a.Type == b.Type;
  }

  public static bool operator !=( SerializableType? a, SerializableType? b ) => !(a == b);

  /// <summary>
  /// Throws InvalidOperationException when the type cannot be rebuilt, so such an instance cannot
  /// be hashed, for example as a dictionary key.
  /// </summary>
  public override int GetHashCode() => (Type ?? throw new InvalidOperationException()).GetHashCode();

  public override bool Equals( object? obj )
  {
    if (obj is null)
      return false;

    var other = obj as SerializableType;
    if (other is null)
      return false;

    return Type == other.Type;
  }

  public bool Equals( SerializableType? type )
  {
    if (type is null)
      return false;

    return Type == type.Type;
  }

  /// <summary>
  /// For a non-generic type only BaseType is set. For a generic type, the regex splits FullName and
  /// the arguments' full names go into GenericTypes.
  /// </summary>
  private void SetPropertiesFromType( Type type )
  {
    var fullName = type.FullName;

    if (!type.IsGenericType)
    {
      HasGenericType = false;
      BaseType = fullName!;
      return;
    }

    var genericArguments = type.GenericTypeArguments;

    // For List<int>, FullName starts with 'System.Collections.Generic.List`1[[...' and group 1
    // yields 'System.Collections.Generic.List'. A name with characters other than word characters
    // and dots before the backtick, such as '+', does not match and leaves the properties
    // unchanged.
    var match = GenericTypeNameRegex().Match( fullName! );
    if (!match.Success)
    {
      Trace.TraceWarning( $"Failed to read generic type {fullName}" );
      return;
    }

    HasGenericType = true;
    BaseType = match.Groups[ 1 ].Value;
    GenericTypes = genericArguments.Select( x => x.FullName! ).ToArray();
  }

  private Type? CreateTypeFromProperties()
  {
    Type? result = null;

    if (HasGenericType)
    {
      result = CreateGenericType();

      if (result is null)
        return null;

      // Type.GetType with a name that lacks an assembly searches only the calling assembly and the
      // core library. Names that fail are dropped here, and the length check below then catches
      // the shortfall.
      var genericTypes = GenericTypes.Select( Type.GetType ).Where( x => x is not null ).ToArray()!;

      // This case is reached when some argument names do not resolve or the count does not match.
      if (genericTypes.Length != result.GetGenericArguments().Length)
      {
        var genericTypeNames = string.Join( ", ", GenericTypes );
        Trace.TraceWarning( $"Failed to create type for base type '{BaseType}' and generic types '{genericTypeNames}'" );
        return null;
      }

      result = result.MakeGenericType( genericTypes );
    }
    else
    {
      result = Type.GetType( BaseType );
    }

    return result;
  }

  /// <summary>
  /// Matches by substring in dictionary enumeration order, so BaseType only has to contain a key,
  /// e.g. 'System.Collections.Generic.List' maps to List&lt;&gt;.
  /// </summary>
  private Type? CreateGenericType()
  {
    foreach (var (genericTypeName, t) in _SupportedGenericTypes)
    {
      if (BaseType.Contains( genericTypeName ))
        return t;
    }

    return null;
  }

  /// <summary>
  /// Group 1 captures the dotted name before the backtick and group 2 the arity digits; only group
  /// 1 is read.
  /// </summary>
  [GeneratedRegex( @"^([\w\.]+)`(\d+).*$" )]
  private static partial Regex GenericTypeNameRegex();
}

public static class SerializableTypeExtensions
{
  /// <summary>
  /// Generic types combine the runtime Name, which keeps the arity suffix, with the stored full
  /// argument names. For example, List&lt;int&gt; gives 'List`1&lt;System.Int32&gt;'.
  /// </summary>
  public static string ToReadableString( this SerializableType type )
  {
    if (type is null || type.Type is null)
      return string.Empty;

    if (!type.HasGenericType)
    {
      return type.Type.Name;
    }

    var typeName = type.Type.Name;

    var genericTypeNames = string.Join( ", ", type.GenericTypes );
    return $"{typeName}<{genericTypeNames}>";
  }
}
