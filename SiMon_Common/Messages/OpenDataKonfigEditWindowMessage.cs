namespace SiMon_Common.Messages
{
    using CommunityToolkit.Mvvm.Messaging.Messages;

    using SiMon_Classes;
    using SiMon_Common.Enums;
    using SiMon_Common.Interfaces;

    /// <summary>
    /// Message to open the datakonfig edit window
    /// </summary>
    public class OpenDataKonfigEditWindowMessage : RequestMessage<DialogResultType>, IMessage
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="cache"> Cache which is used for the window </param>
        /// <param name="mode"> Edit Mode for the window </param>
        /// <param name="dataKonfig"> Datakonfig on which to open the window, in case of only one or the preselected one </param>
        public OpenDataKonfigEditWindowMessage(clsCacheBase cache, DataKonfigEditMode mode, clsDataKonfig dataKonfig)
        {
            this.Cache = cache;
            // This may be a single datakonfig or the preselected one, depending on the mode.
            this.DataKonfig = dataKonfig;
            this.Mode = mode;
        }

        public clsCacheBase Cache { get; }

        public clsDataKonfig DataKonfig { get; }

        public DataKonfigEditMode Mode { get; }
    }
}
