/*
 * Synchronous request for file paths, passing a filter, a multi-selection switch and an optional
 * start folder; the defaults are an empty filter, single selection and a null start folder.
 */
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages;

public class RequestFilePathMessage : CommunityToolkit.Mvvm.Messaging.Messages.RequestMessage<RequestFilePathMessageResults>, IMessage
{
    public RequestFilePathMessage(string fileFilter = "", bool allowMultiSelection = false, string? startupLocation = null)
    {
        FileFilter = fileFilter;
        AllowMultiSelection = allowMultiSelection;
        StartupLocation = startupLocation;
    }

    public string FileFilter { get; }
    public bool AllowMultiSelection { get; }
    public string? StartupLocation { get; }
}
