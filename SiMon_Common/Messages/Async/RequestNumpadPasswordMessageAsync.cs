/*
 * Requests a password entered on a numpad. The request says whether the input is shown, and
 * optionally carries a verification delegate and a text to show when verification fails. The reply
 * is a RequestNumpadPasswordMessageResults.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using System;

namespace SiMon_Common.Messages.Async
{
	public class RequestNumpadPasswordMessageAsync : AsyncRequestMessage<RequestNumpadPasswordMessageResults>, IMessage
	{
		public bool ShowInput { get; }
		public bool VerifyInput { get; }
		public Func<string, bool>? VerificationFunction { get; }
		public bool ShowPasswordIncorrectMessage { get; }
		public string PasswordIncorrectMessage { get; } = "Password incorrect";

		/// <summary>
		/// With this constructor, VerifyInput and ShowPasswordIncorrectMessage stay false and the
		/// default message text is kept.
		/// </summary>
		public RequestNumpadPasswordMessageAsync(bool showInput) : base()
		{
			ShowInput = showInput;
		}

		public RequestNumpadPasswordMessageAsync(bool showInput, Func<string, bool>? verificationFunction, string passwordIncorrectMessage = "Password incorrect") : base()
		{
			ShowInput = showInput;
			// Verification is switched on exactly when a delegate is supplied.
			VerifyInput = verificationFunction is not null;
			VerificationFunction = verificationFunction;
			// An empty or whitespace message turns the message off; for example, "" gives false
			// while the property still holds "".
			ShowPasswordIncorrectMessage = !string.IsNullOrWhiteSpace(passwordIncorrectMessage);
			PasswordIncorrectMessage = passwordIncorrectMessage;
		}
	}
}
