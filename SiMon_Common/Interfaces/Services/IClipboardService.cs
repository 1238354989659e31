/*
 * Hides clipboard access behind one method that takes the text to copy.
 */
namespace SiMon_Common.Interfaces.Services;

public interface IClipboardService
{
    void CopyToClipboard(string text);
}
