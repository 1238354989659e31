using System;

namespace WebSockets.Events
{
    public class TextFrameEventArgs : EventArgs
    {
        /// <summary>
        /// The received text, already decrypted when the sender had encrypted it.
        /// </summary>
        public string Text { get; }

        public bool WasEncrypted { get; }

        public TextFrameEventArgs(string text, bool wasEncrypted)
        {
            Text = text;
            WasEncrypted = wasEncrypted;
        }
    }
}
