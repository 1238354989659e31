/*
 * Asks a recipient, with no parameters, to pick a named XamlType; the reply holds a
 * NameAndXamlType or a cancellation.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using PelroVan.WPF.Interfaces;
using PelroVan.WPF.ReturnValues;

namespace PelroVan.WPF.Messages.Async;

public class RequestXamlTypeMessageAsync : AsyncRequestMessage<RequestXamlTypeMessageResult>, IMessage
{
}

public class RequestXamlTypeMessageResult
{
    /// <summary>
    /// SelectedItem stays null on this result.
    /// </summary>
    public static RequestXamlTypeMessageResult CancelledResult => new()
    {
        Cancelled = true
    };

    /// <summary>
    /// Builds the NameAndXamlType from a name and a type, while the next constructor takes a
    /// ready-made one.
    /// </summary>
    public RequestXamlTypeMessageResult(string name, XamlType resultingType)
    {
        SelectedItem = new NameAndXamlType(name, resultingType);
    }

    public RequestXamlTypeMessageResult(NameAndXamlType nameAndXamlType)
    {
        SelectedItem = nameAndXamlType;
    }

    private RequestXamlTypeMessageResult() { }

    public NameAndXamlType SelectedItem { get; }
    public bool Cancelled { get; private set; }
}
