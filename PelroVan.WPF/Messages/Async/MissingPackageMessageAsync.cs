/*
 * Carries a list of missing dependencies to a recipient that replies asynchronously with a bool;
 * the list reference is stored as given.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;
using PelroVan.WPF.ReturnValues;
using System.Collections.Generic;

namespace PelroVan.WPF.Messages.Async;

public class MissingPackageMessageAsync : AsyncRequestMessage<bool>, IMessage
{
    public List<MissingDependency> MissingPackages { get; }

    public MissingPackageMessageAsync(List<MissingDependency> missingPackages)
    {
        MissingPackages = missingPackages;
    }
}
