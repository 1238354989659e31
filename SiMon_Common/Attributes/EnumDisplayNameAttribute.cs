/*
 * Defines a display-name attribute for enum members and an enum extension that reads it through
 * the shared attribute lookup, falling back to a caller-supplied default.
 */
using SiMon_Common.Extensions;
using System.ComponentModel;

namespace SiMon_Common.Attributes
{
   /// <summary>
   /// Limited to fields, which is what enum members are, unlike the description attribute that
   /// accepts any target.
   /// </summary>
   [AttributeUsage( AttributeTargets.Field )]
   public class EnumDisplayNameAttribute : DisplayNameAttribute
   {
      public EnumDisplayNameAttribute() : base() { }

      public EnumDisplayNameAttribute( string displayName ) : base( displayName ) { }
   }

   public static class EnumDisplayNameAttributeExtensions
   {
      public static string GetDisplayName( this Enum enumeration, string defaultValue = "" )
      {
         return enumeration.GetAttributeValue<EnumDisplayNameAttribute, string>( x => x.DisplayName, defaultValue ) ?? defaultValue;
      }
   }

}
