/*
 * Makes text usable as a file name. The static constructor caches the platform's invalid file-name
 * characters once, and Sanitize reads that set on every call.
 */
namespace SiMon_Common.Utility;

public static 
    class FileNameSanitizer
{
    private
        static
            readonly
            HashSet<char>
            _ForbiddenFileNameChars;

    static FileNameSanitizer()
    {
        var list = new HashSet<char>();
        foreach(char character in Path.GetInvalidFileNameChars())
            list.Add(character);
        _ForbiddenFileNameChars = list;
    }

    public static string
        Sanitize(
            string input)
    {
        var builder = new System.Text.StringBuilder();
        // Trimming first means leading and trailing whitespace vanishes instead of turning into
        // underscores, so " a b " becomes "a_b".
        var trimmed = input.Trim();
        for(int i=0; i<trimmed.Length; ++i)
        {
            var current = trimmed[i];
            // Forbidden characters are dropped before the whitespace check, so a character in both
            // sets is removed, not replaced.
            if(_ForbiddenFileNameChars.Contains(current))
                continue;
            if(char.IsWhiteSpace(current))
                builder.Append('_');
            else
                builder.Append(current);
        }
        return builder.ToString();
    }
}
