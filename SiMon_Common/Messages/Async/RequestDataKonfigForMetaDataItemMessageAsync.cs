/*
 * Asks a recipient for the clsDataKonfig belonging to a given clsIODKMetaData item, awaited as the
 * reply.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class RequestDataKonfigForMetaDataItemMessageAsync : AsyncRequestMessage<clsDataKonfig>, IMessage
	{
		public clsIODKMetaData MetaDataItem { get; }

		public RequestDataKonfigForMetaDataItemMessageAsync(clsIODKMetaData metaItem) : base()
		{
			MetaDataItem = metaItem;
		}
	}
}
