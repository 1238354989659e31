namespace SiMon_Common.Messages
{
    using System;

    /// <summary>
    /// Message indicating that we have switched to a certain view
    /// </summary>
    public class SwitchedViewMessage
    {
        /// <summary>
        /// Sent after a switch has happened, naming the view model type now shown.
        /// </summary>
        public SwitchedViewMessage(Type targetType)
        {
            this.TargetType = targetType;
        }

        public Type TargetType { get; }
    }
}
