/*
 * Asks a recipient, with no input data, to choose a name and XamlType pair. The reply is either
 * that pair or a cancelled marker.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Messages.Async
{
	public class RequestXamlTypeMessageAsync : AsyncRequestMessage<RequestXamlTypeMessageResult>, IMessage
	{
		public RequestXamlTypeMessageAsync() : base()
		{
		}
	}

	public class RequestXamlTypeMessageResult
	{
		/// <summary>
		/// A new instance is built on each access, leaving SelectedItem null.
		/// </summary>
		public static RequestXamlTypeMessageResult CancelledResult => new()
		{
			Cancelled = true
		};

		/// <summary>
		/// Packs the separate name and type into a new NameAndXamlType, giving the same shape as
		/// the other constructor.
		/// </summary>
		public RequestXamlTypeMessageResult(string name, XamlType resultingType)
		{
			SelectedItem = new NameAndXamlType(name, resultingType);
		}

		public RequestXamlTypeMessageResult(NameAndXamlType nameAndXamlType)
		{
			SelectedItem = nameAndXamlType;
		}

		private RequestXamlTypeMessageResult()
		{
		}

		public NameAndXamlType? SelectedItem { get; }
		public bool Cancelled { get; private set; }
	}
}
