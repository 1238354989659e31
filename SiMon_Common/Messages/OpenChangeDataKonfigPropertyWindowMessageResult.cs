namespace SiMon_Common.Messages
{
    using System.Collections.Generic;

    using SiMon_Classes;

    /// <summary>
    /// Result of the <see cref="DataKonfigPropertyChange"/> window, with all necessary information to push the new property to all included datakonfigs
    /// </summary>
    public class OpenChangeDataKonfigPropertyWindowMessageResult
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="OpenChangeDataKonfigPropertyWindowMessageResult"/> class.
        /// </summary>
        private OpenChangeDataKonfigPropertyWindowMessageResult()
        {
            this.DataKonfigs = new List<clsDataKonfig>();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="OpenChangeDataKonfigPropertyWindowMessageResult"/> class.
        /// </summary>
        /// <param name="dataKonfigs">List of datakonfigs that should be affected</param>
        /// <param name="value">Complete New Value that should pushed</param>
        /// <param name="pushImmediately">Flag, to indicate if the value should be pushed immediately</param>
        public OpenChangeDataKonfigPropertyWindowMessageResult(List<clsDataKonfig> dataKonfigs, object value, bool pushImmediately)
        {
            this.DataKonfigs = dataKonfigs;
            this.Value = value;
            this.PushImmediately = pushImmediately;
        }

        /// <summary>
        /// Gets the  <see cref="CancelledResult"/>.
        /// </summary>
        public static OpenChangeDataKonfigPropertyWindowMessageResult CancelledResult => new() { Cancelled = true };

        /// <summary>
        /// Gets the value of the datakonfigs.
        /// </summary>
        public List<clsDataKonfig> DataKonfigs { get; }

        /// <summary>
        /// Gets the value.
        /// </summary>
        public object Value { get; }

        /// <summary>
        /// Gets a value indicating whether the result should be pushed to all datakonfigs immediately.
        /// </summary>
        public bool PushImmediately { get; }

        /// <summary>
        /// Gets a value indicating whether the window has been cancelled or not.
        /// </summary>
        public bool Cancelled { get; private set; }
    }
}
