/*
 * Fluent StringBuilder helpers for indented, quoted and column-padded text, plus in-place trimming
 * of leading and trailing whitespace. Each helper returns the same builder, so calls can be
 * chained. Indentation with spaces takes its width from the shared static SpacesPerTab.
 */
using System.Text;

namespace SiMon_Common.Extensions
{
   public static class StringBuilderExtensions
   {
      /// <summary>
      /// Static and settable, so a change here alters space indentation for every caller. With the
      /// default 4, AppendTabs(2, true) appends 8 spaces.
      /// </summary>
      public static int SpacesPerTab { get; set; } = 4;

      public static StringBuilder Tab( this StringBuilder builder, bool spacesInsteadOfTabs = false )
      {
         return AppendTabs( builder, 1, spacesInsteadOfTabs );
      }

      /// <summary>
      /// A negative tabs value makes StringBuilder.Append(char, int) throw
      /// ArgumentOutOfRangeException.
      /// </summary>
      public static StringBuilder AppendTabs( this StringBuilder builder, int tabs, bool spacesInsteadOfTabs = false )
      {
         if (spacesInsteadOfTabs)
            return builder.Append( ' ', tabs * SpacesPerTab );
         else
            return builder.Append( '\t', tabs );
      }

      public static StringBuilder Quote( this StringBuilder builder )
      {
         return builder.Append( '\"' );
      }

      /// <summary>
      /// Writes a quote, the item's text and another quote, e.g. 42 becomes "42"; quote characters
      /// inside the item are not escaped.
      /// </summary>
      public static StringBuilder Quotes( this StringBuilder builder, object itemToSurroundBy )
      {
         return builder.Quote().Append( itemToSurroundBy ).Quote();
      }

      /// <summary>
      /// Appends content and somes whitespace until padding has been reached. Negative padding is interpreted as 0 (no padding).
      /// </summary>
      public static StringBuilder AppendPadded( this StringBuilder builder, string content, int padding )
      {
         // Example: content "abc" with padding 6 gets 3 trailing spaces, while content at least as
         // long as the padding gets none.
         int MaxPadding( string input )
         {
            return Math.Max( 0, padding - input.Length );
         }

         builder.Append( content ).Append( ' ', MaxPadding( content ) );
         return builder;
      }

      public static StringBuilder TrimStart( this StringBuilder builder )
      {
         if (builder.Length == 0)
            return builder;

         // Counts the leading whitespace, then removes it with a single Remove call; an
         // all-whitespace builder ends up empty.
         var start = 0;
         while (start < builder.Length)
         {
            if (char.IsWhiteSpace( builder[ start ] ))
            {
               start++;
            }
            else
            {
               break;
            }
         }
         return builder.Remove( 0, start );
      }

      public static StringBuilder TrimEnd( this StringBuilder builder )
      {
         if (builder.Length == 0)
            return builder;

         // Scans back from the end; if every character is whitespace, end reaches -1 and Length
         // becomes 0.
         var end = builder.Length - 1;
         while (end >= 0)
         {
            if (char.IsWhiteSpace( builder[ end ] ))
            {
               end--;
            }
            else
            {
               break;
            }
         }

         if (end < builder.Length - 1)
         { //Know we have something to trim
            builder.Length = end + 1;
         }

         return builder;
      }
   }
}
