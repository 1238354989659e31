/*
 * Synchronous request carrying a cache and a list of clsDataKonfig items; a recipient must call
 * Reply during Send, or reading Response throws.
 */
using System.Collections.Generic;
using PelroVan.WPF.Interfaces;
using SiMon_Classes;

namespace PelroVan.WPF.Messages;

public class OpenChangeDataKonfigPropertyWindowMessage : CommunityToolkit.Mvvm.Messaging.Messages.RequestMessage<OpenChangeDataKonfigPropertyWindowMessageResult>, IMessage
{
    public clsCacheBase Cache { get; }
    public List<clsDataKonfig> DataKonfigs { get; }

    public OpenChangeDataKonfigPropertyWindowMessage(clsCacheBase cache, List<clsDataKonfig> dataKonfigs)
    {
        Cache = cache;
        DataKonfigs = dataKonfigs;
    }
}
