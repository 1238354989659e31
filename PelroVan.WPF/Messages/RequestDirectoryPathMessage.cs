/*
 * Synchronous request for one directory path or, with AllowMultiSelection, several; by default it
 * uses single selection and a null StartupLocation.
 */
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages;

public class RequestDirectoryPathMessage : CommunityToolkit.Mvvm.Messaging.Messages.RequestMessage<RequestDirectoryPathMessageResults>, IMessage
{
    public RequestDirectoryPathMessage(bool allowMultiSelection = false, string? startupLocation = null)
    {
        AllowMultiSelection = allowMultiSelection;
        StartupLocation = startupLocation;
    }

    public bool AllowMultiSelection { get; }
    public string? StartupLocation { get; }
}
