/*
 * Messenger shortcuts for view switching. The generic method turns its type argument into a Type
 * and forwards to SwitchViewMessageExtensions.SendSwitchContentMessage. The async variant checks
 * the target type, then sends a SwitchViewMessageAsync.
 */
using System;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Interfaces;
using SiMon_Common.Messages;
using SiMon_Common.Messages.Async;
using SiMon_Common.ViewModels;

namespace SiMon_Common.Messages.Async
{
	public static class SwitchViewMessageAsyncExtensions
	{
		public static void SendSwitchContentMessage<T>(this IMessenger messenger, object? payload = null, bool canNavigateBack = false)//Shortcut method to avoid having to use typeof().
		{
			SwitchViewMessageExtensions.SendSwitchContentMessage(messenger, typeof(T), payload, canNavigateBack);
		}

		public static void SendSwitchContentAsyncMessage(this IMessenger messenger, Type type, object? payload = null, bool canNavigateBack = false)
		{
			// Rejects any type not assignable to IViewModel by throwing InvalidOperationException,
			// so nothing is sent for it.
			if (!type.IsAssignableTo(typeof(IViewModel)))
			{
				throw new InvalidOperationException("Can only switch to viewmodels implementing IViewModel");
			}

			// The message returned by Send is discarded, so this method does not wait for the
			// boolean reply.
			messenger.Send(new SwitchViewMessageAsync(type, payload, canNavigateBack));
		}
	}
}
