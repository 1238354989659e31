using SiMon_Common.Enums;

namespace SiMon_Common.Messages
{
    /// <summary>
    /// Messenger Message, for requesting the change of the open menu in the datakonfig export window
    /// </summary>
    public class ExportDatakonfigMenuChangeMessage
    {
        /// <summary>
        /// Identify which menu the window should show
        /// </summary>
        public ExportDatakonfigMenuType ChangeToMenu { get; }

        /// <summary>
        /// Constructor
        /// </summary>
        public ExportDatakonfigMenuChangeMessage(ExportDatakonfigMenuType changeTo)
        {
            // The value is stored as given, with no check against the known menu types.
            this.ChangeToMenu = changeTo;
        }
    }
}
