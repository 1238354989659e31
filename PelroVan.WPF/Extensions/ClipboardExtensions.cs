using PelroVan.WPF.Business;
using System.Text;

namespace PelroVan.WPF.Extensions;

/// <summary>
/// Puts text on the clipboard through ClipboardHelper; false when the clipboard could not be
/// written.
/// </summary>
public static class ClipboardExtensions
{
    public static bool ToClipboard(this string text) => ClipboardHelper.CopyTextToClipboard(text);

    public static bool ToClipboard(this StringBuilder text) => ClipboardHelper.CopyTextToClipboard(text.ToString());
}
