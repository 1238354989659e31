using System;
using System.IO;
using System.Linq;
using System.Text;

namespace SiMon_Classes
{
    public static class FileExtensions
    {
        //Use a cached version so that we don't have to generate a new copy of this every time
        private static char[] _Invalids = null;

        /// <summary>
        /// Make a valid filename
        /// </summary>
        /// <param name="replacement">
        /// A single char to replace invalid chars in the text, or a null value to remove all invalid chars.
        /// </param>
        /// <param name="fancy">
        /// Replace some disallowed quote and forward slash characters with special fancier versions
        /// </param>
        public static string MakeValidFileName(this string text, char? replacement = '_', bool fancy = true)
        {

            // make a copy of the text
            StringBuilder formatted = new StringBuilder(text.Length);

            // lazy creation of Invalids removes startup hit
            if (_Invalids == null)
            {
                // The invalid set is platform dependent, so names valid on one OS may still be
                // rejected on another.
                _Invalids = Path.GetInvalidFileNameChars();
            }

            bool changed = false;
            for (int i = 0; i < text.Length; i++)
            {
                char current = text[i];
                if (_Invalids.Contains(current))
                {
                    changed = true;
                    //decrease allocations by only checking value types once
                    char r = replacement.GetValueOrDefault();

                    // Fancy substitutes override the replacement, so quotes and slashes still map
                    // even when replacement is null.
                    if (fancy)
                    {
                        if (current == '\"')
                        {
                            r = '”';
                        }
                        else if (current == '\'')
                        {
                            r = '’';
                        }
                        else if (current == '/')
                        {
                            r = '⁄';
                        }

                    }

                    // Skips appending when no replacement char exists, e.g. "a/b" with null and
                    // fancy off becomes "ab".
                    if(r != '\0')
                    {
                        formatted.Append(r);
                    }
                }
                else
                {
                    formatted.Append(current);
                }
            }

            // Empty input or input made only of removed chars would give an empty name; "_" keeps
            // the result usable.
            if(formatted.Length == 0)
            {
                return "_";
            }

            // Return original if unchanged
            return changed ? formatted.ToString() : text;
        }
    }
}
