/*
 * Clipboard implementation that ignores the text it is given.
 */
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services;

public class EmptyClipboardService : IClipboardService
{
    public void CopyToClipboard(string text)
    {
    }
}
