/*
 * Carries an IDevOpsChangeable item together with its clsMacroTemplateMetaData and a TrySaving
 * flag that defaults to false; all three are fixed after construction.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Classes;
    using SiMon_Common.Interfaces;

    public class MetaDataChangedMessage : IMessage
    {
        public MetaDataChangedMessage(IDevOpsChangeable item, clsMacroTemplateMetaData metaData, bool trySaving = false)
        {
            this.Item = item;
            this.MetaData = metaData;
            this.TrySaving = trySaving;
        }

        public IDevOpsChangeable Item { get; }

        public clsMacroTemplateMetaData MetaData { get; }

        public bool TrySaving { get; }
    }
}
