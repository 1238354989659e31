namespace SiMon_Common.Messages
{
    using System.Collections.Generic;

    using SiMon_Classes;
    using SiMon_Common.Interfaces;

    /// <summary>
    /// Message for requesting a new value push for a given group of <see cref="clsDataKonfig"/>s
    /// </summary>
    public class PushDataKonfigValueMessage : IMessage
    {
        /// <summary>
        /// pushImmediately defaults to false. The list is stored by reference, so the sender and
        /// receivers share it.
        /// </summary>
        public PushDataKonfigValueMessage(List<clsDataKonfig> dataKonfigs, object value, bool pushImmediately = false)
        {
            this.DataKonfigs = dataKonfigs;
            this.Value = value;
            this.PushImmediately = pushImmediately;
        }

        public List<clsDataKonfig> DataKonfigs { get; }

        public object Value { get; }

        public bool PushImmediately { get; }
    }
}
