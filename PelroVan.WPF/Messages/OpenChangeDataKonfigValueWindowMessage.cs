/*
 * Synchronous request carrying a cache and a list of clsDataKonfig items; a recipient must call
 * Reply during Send, or reading Response throws.
 */
using System.Collections.Generic;
using PelroVan.WPF.Interfaces;
using SiMon_Classes;

namespace PelroVan.WPF.Messages;

public class OpenChangeDataKonfigValueWindowMessage : CommunityToolkit.Mvvm.Messaging.Messages.RequestMessage<OpenChangeDataKonfigValueWindowMessageResult>, IMessage
{
    public clsCacheBase Cache { get; }
    public List<clsDataKonfig> DataKonfigs { get; }

    public OpenChangeDataKonfigValueWindowMessage(clsCacheBase cache, List<clsDataKonfig> dataKonfigs)
    {
        Cache = cache;
        DataKonfigs = dataKonfigs;
    }
}
