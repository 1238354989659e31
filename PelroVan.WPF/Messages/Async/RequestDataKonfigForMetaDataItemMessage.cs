/*
 * Asks a recipient for the clsDataKonfig belonging to one metadata item; the sender awaits the
 * value the recipient supplies through Reply.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using SiMon_Classes;

namespace PelroVan.WPF.Messages.Async;

public class RequestDataKonfigForMetaDataItemMessage : AsyncRequestMessage<clsDataKonfig>, IMessage
{
    public clsIODKMetaData MetaDataItem { get; }

    public RequestDataKonfigForMetaDataItemMessage(clsIODKMetaData metaItem)
    {
        MetaDataItem = metaItem;
    }
}
