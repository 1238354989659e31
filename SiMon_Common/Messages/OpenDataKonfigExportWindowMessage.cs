namespace SiMon_Common.Messages
{
    using System.Collections.Generic;

    using CommunityToolkit.Mvvm.Messaging.Messages;

    using SiMon_Classes;
    using SiMon_Common.Enums;
    using SiMon_Common.Interfaces;

    /// <summary>
    /// Message to open the datakonfig export window
    /// </summary>
    public class OpenDataKonfigExportWindowMessage : RequestMessage<DialogResultType>, IMessage
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="cache"> Cache which is used for the window</param>
        /// <param name="dks"> List of datakonfigs that should be exported</param>
        public OpenDataKonfigExportWindowMessage(clsCacheBase cache, List<clsDataKonfig> dks)
        {
            this.Cache = cache;
            // The list is stored by reference, not copied, so later changes by either side are
            // visible to both.
            this.DataKonfigs = dks;
        }

        public clsCacheBase Cache { get; }

        public List<clsDataKonfig> DataKonfigs { get; }
    }
}
