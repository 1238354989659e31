namespace SiMon_Common.Messages
{
    using System.Collections.Generic;

    using SiMon_Classes;

    /// <summary>
    /// Result of the <see cref="DataKonfigValueChange"/> window, with all necessary information to push the new value
    /// </summary>
    public class OpenChangeDataKonfigValueWindowMessageResult
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="OpenChangeDataKonfigValueWindowMessageResult"/> class.
        /// </summary>
        private OpenChangeDataKonfigValueWindowMessageResult()
        {
            this.DataKonfigs = new List<clsDataKonfig>();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="OpenChangeDataKonfigValueWindowMessageResult"/> class.
        /// </summary>
        /// <param name="dataKonfigs">List of datakonfigs that should be affected</param>
        /// <param name="value">New Value that should pushed</param>
        /// <param name="pushImmediately">Flag, to indicate if the value should be pushed immediately</param>
        public OpenChangeDataKonfigValueWindowMessageResult(List<clsDataKonfig> dataKonfigs, object value, bool pushImmediately)
        {
            this.DataKonfigs = dataKonfigs;
            this.Value = value;
            this.PushImmediately = pushImmediately;
        }

        /// <summary>
        /// Convenience property for generating the "cancelled" result.
        /// </summary>
        public static OpenChangeDataKonfigValueWindowMessageResult CancelledResult => new() { Cancelled = true };

        /// <summary>Gets the data konfigs.</summary>
        public List<clsDataKonfig> DataKonfigs { get; }

        /// <summary>Gets the value.</summary>
        public object Value { get; }

        /// <summary>Gets a value indicating whether [push immediately].</summary>
        public bool PushImmediately { get; }

        /// <summary>
        /// Gets a value indicating whether the window has been cancelled or not.
        /// </summary>
        public bool Cancelled { get; private set; }
    }
}
