/*
 * Requests a switch to the view given by TargetType, with an optional payload and a
 * back-navigation flag, and awaits a boolean reply. The type is not validated here;
 * SendSwitchContentAsyncMessage checks it before sending.
 */
using SiMon_Common.ViewModels;
using System;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Messages;

namespace SiMon_Common.Messages.Async
{
	public class SwitchViewMessageAsync : AsyncRequestMessage<bool>
	{
		public SwitchViewMessageAsync(Type targetType, object? payload = null,
		bool canNavigateBack = false) : base()
		{
			TargetType = targetType;
			Payload = payload;
			CanNavigateBack = canNavigateBack;
		}

		public Type TargetType { get; }
		public object? Payload { get; }
		public bool CanNavigateBack { get; }
	}
}
