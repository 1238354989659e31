/*
 * Passes a list of missing dependencies to a recipient and awaits a boolean reply. The list is
 * stored as given, not copied.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using SiMon_Common.ReturnValues;
using System.Collections.Generic;

namespace SiMon_Common.Messages.Async
{
	public class MissingPackageMessageAsync : AsyncRequestMessage<bool>, IMessage
	{
		public List<MissingDependency> MissingPackages { get; }

		public MissingPackageMessageAsync(List<MissingDependency> missingPackages) : base()
		{
			MissingPackages = missingPackages;
		}
	}
}
