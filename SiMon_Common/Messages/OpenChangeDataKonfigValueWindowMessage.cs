namespace SiMon_Common.Messages
{
    using System.Collections.Generic;

    using CommunityToolkit.Mvvm.Messaging.Messages;

    using SiMon_Classes;
    using SiMon_Common.Interfaces;

    /// <summary>
    /// Message for requesting a the value change UI for a given group of <see cref="clsDataKonfig"/>s
    /// </summary>
    public class OpenChangeDataKonfigValueWindowMessage : RequestMessage<OpenChangeDataKonfigValueWindowMessageResult>, IMessage
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="OpenChangeDataKonfigValueWindowMessage"/> class.
        /// </summary>
        /// <param name="dataKonfigs">List of datakonfigs that should be affected</param>
        public OpenChangeDataKonfigValueWindowMessage(clsCacheBase cache, List<clsDataKonfig> dataKonfigs)
        {
            this.Cache = cache;
            // The list is kept by reference, so the window sees the sender's list.
            this.DataKonfigs = dataKonfigs;
        }

        public clsCacheBase Cache { get; }

        /// <summary>Gets the data konfigs.</summary>
        public List<clsDataKonfig> DataKonfigs { get; }
    }
}
