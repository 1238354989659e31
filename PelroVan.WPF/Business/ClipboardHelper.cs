/*
 * Copies text to the WPF clipboard and reports success as a boolean, turning a clipboard
 * ExternalException into a debug trace and false instead of throwing.
 */
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows;

namespace PelroVan.WPF.Business
{
    public static class ClipboardHelper
    {
        public static bool CopyTextToClipboard(string text)
        {
            try
            {
                Clipboard.SetText(text);
                return true;
            }
            catch (ExternalException EXEx)
            {
                Debug.WriteLine(EXEx);
                return false;
            }
        }
    }
}
