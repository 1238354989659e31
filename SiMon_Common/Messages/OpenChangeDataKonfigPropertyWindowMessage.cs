namespace SiMon_Common.Messages
{
    using System.Collections.Generic;

    using CommunityToolkit.Mvvm.Messaging.Messages;

    using SiMon_Classes;
    using SiMon_Common.Interfaces;

    /// <summary>
    /// Message for requesting a new value for a given group of <see cref="clsDataKonfig"/>s
    /// </summary>
    public class OpenChangeDataKonfigPropertyWindowMessage : RequestMessage<OpenChangeDataKonfigPropertyWindowMessageResult>, IMessage
    {
        public OpenChangeDataKonfigPropertyWindowMessage(clsCacheBase cache, List<clsDataKonfig> dataKonfigs)
        {
            this.Cache = cache;
            this.DataKonfigs = dataKonfigs;
        }

        public clsCacheBase Cache { get; }

        public List<clsDataKonfig> DataKonfigs { get; }
    }
}
