/*
 * Copies non-blank text to the clipboard through an extension method and ignores any exception the
 * copy throws.
 */
using System;
using SiMon_Common.Interfaces.Services;
using PelroVan.WPF.Extensions;

namespace PelroVan.WPF.Services;

public class WindowsClipboardService : IClipboardService
{
        public void CopyToClipboard(string text)
        {
            // Null, empty or whitespace-only text is dropped without touching the clipboard.
            if (string.IsNullOrWhiteSpace(text)) return;
            try
            {
                text.ToClipboard();
            }
            catch (Exception)
            {

            }
        }
}
