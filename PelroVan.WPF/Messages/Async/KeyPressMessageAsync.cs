/*
 * Defines a request message that carries a WPF key event through the messenger and collects an
 * asynchronous bool reply.
 */
using System.Windows.Input;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class KeyPressMessageAsync(KeyEventArgs args)
	: AsyncRequestMessage<bool>, IMessage
{
	public KeyEventArgs KeyPressArgs { get; } = args;
}
