using SiMon_Classes;

namespace PelroVan.WPF.Messages
{
	/// <summary>
	/// If metadata has been changed anywhere in the code, this message shall be sent.<br />
	/// Any instance of the metadata view is subscribed to this message.
	/// </summary>
	public class MetaDataChangedMessage : Interfaces.IMessage
	{
		/// <summary>
		///  The item for which the meta-data was changed.
		/// </summary>
		public IDevOpsChangeable Item { get; }
		/// <summary>
		///  The changed meta-data.
		/// </summary>
		public clsMacroTemplateMetaData MetaData { get; }

		/// <summary>
		/// True, if the new meta-data should be saved.
		/// </summary>
		public bool TrySaving { get; }

		/// <summary>
		/// trySaving defaults to false, so by default the change is only announced and no save is
		/// requested.
		/// </summary>
		public MetaDataChangedMessage(IDevOpsChangeable item, clsMacroTemplateMetaData metaData, bool trySaving = false)
		{
			this.Item = item;
			this.MetaData = metaData;
			this.TrySaving = trySaving;
		}
	}
}
