/*
 * Two request messages ask a receiver to open a data-configuration dialog, to edit one
 * configuration in a given mode or to export a list; the sender gets a DialogResultType reply
 * through RequestMessage.
 */
using System.Collections.Generic;
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;

namespace PelroVan.WPF.Messages
{
	public class OpenDataKonfigEditWindowMessage : RequestMessage<DialogResultType>, Interfaces.IMessage
	{
		public clsCacheBase Cache { get; }
		public clsDataKonfig DataKonfig { get; }
		public DataKonfigEditMode Mode { get; }

		public OpenDataKonfigEditWindowMessage(clsCacheBase cache, DataKonfigEditMode mode, clsDataKonfig dataKonfig)
		{
			this.Cache = cache;
			this.DataKonfig = dataKonfig;
			this.Mode = mode;
		}
	}

	public class OpenDataKonfigExportWindowMessage : RequestMessage<DialogResultType>, Interfaces.IMessage
	{
		public clsCacheBase Cache { get; }
		public List<clsDataKonfig> DataKonfigs { get; }

		/// <summary>
		/// The list reference is kept as passed, not copied.
		/// </summary>
		public OpenDataKonfigExportWindowMessage(clsCacheBase cache, List<clsDataKonfig> dks)
		{
			this.Cache = cache;
			this.DataKonfigs = dks;
		}
	}
}
