namespace SiMon_Common.Messages
{
    using System.Collections.Generic;

    using CommunityToolkit.Mvvm.Messaging.Messages;

    using SiMon_Classes;
    using SiMon_Common.Enums;
    using SiMon_Common.Interfaces;

    /// <summary>
    /// Message to open the datakonfig diagram window
    /// </summary>
    public class OpenDataKonfigDiagramMessage : RequestMessage<DialogResultType>, IMessage
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="cache">Cache object, that the window should work with</param>
        /// <param name="dks"> Datakonfigs, whose dependencies should be displayed</param>
        public OpenDataKonfigDiagramMessage(clsCacheBase cache, List<clsDataKonfig> dks)
        {
            this.Cache = cache;
            // The list is stored by reference, so the sender and the window share it.
            this.DataKonfigs = dks;
        }

        public clsCacheBase Cache { get; }

        public List<clsDataKonfig> DataKonfigs { get; }
    }
}
