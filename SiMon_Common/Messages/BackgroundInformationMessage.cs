/*
 * IMessage carrying a text message and a timestamp, both fixed at construction.
 */
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages
{
    public class BackgroundInformationMessage : IMessage
    {
        public string Message { get; }

        public DateTime Timestamp { get; }

        public BackgroundInformationMessage(string message, DateTime timestamp = default)
        {
            Message = message;
            // An omitted or default (MinValue) timestamp becomes local current time, so MinValue
            // itself cannot be stored.
            Timestamp = timestamp == default ? DateTime.Now : timestamp;
        }
    }
}
