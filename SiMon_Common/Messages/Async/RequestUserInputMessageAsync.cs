/*
 * Asks a recipient for free text input, passing a title, a message and a suggestion string. The
 * reply holds the entered text or a cancelled marker.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class RequestUserInputMessageAsync : AsyncRequestMessage<RequestUserInputMessageResults>, IMessage
	{
		public RequestUserInputMessageAsync(string title, string message, string suggestion) : base()
		{
			Title = title;
			Message = message;
			Suggestion = suggestion;
		}

		public string Title { get; }
		public string Message { get; }
		public string Suggestion { get; }
	}

	public class RequestUserInputMessageResults
	{
		/// <summary>
		/// A new instance is built on each access, leaving Input null, so check Cancelled before
		/// reading it.
		/// </summary>
		public static RequestUserInputMessageResults CancelledResult => new()
		{
			Cancelled = true
		};

		private RequestUserInputMessageResults()
		{
		}

		public RequestUserInputMessageResults(string input)
		{
			Input = input;
		}

		public string Input { get; }
		public bool Cancelled { get; private set; }
	}
}
