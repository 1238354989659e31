/*
 * Removes every whitespace character, inner ones included, e.g. 'a b c' becomes 'abc'.
 */
namespace SiMon_Common.Extensions;

public static class StringExtensions
{
  public static string RemoveAllWhitespace(this string input)
  {
    return new string(input.Where(x => !char.IsWhiteSpace(x)).ToArray());
  }
}
