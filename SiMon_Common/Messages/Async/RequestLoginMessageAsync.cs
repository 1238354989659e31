/*
 * Asks a recipient for login credentials, with a title and message to show. The awaited reply
 * holds either a username and password or a cancelled marker.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class RequestLoginMessageAsync : AsyncRequestMessage<RequestLoginMessageResults>, IMessage
	{
		public RequestLoginMessageAsync(string title, string message) : base()
		{
			Title = title;
			Message = message;
		}

		public string Title { get; }
		public string Message { get; }
	}

	public class RequestLoginMessageResults
	{
		/// <summary>
		/// A new instance is built on each access. Username and Password stay null here, so check
		/// Cancelled before reading them.
		/// </summary>
		public static RequestLoginMessageResults CancelledResult => new()
		{
			Cancelled = true
		};

		private RequestLoginMessageResults()
		{
		}

		public RequestLoginMessageResults(string username, string password)
		{
			Username = username;
			Password = password;
		}

		public string Username { get; }
		public string Password { get; }
		public bool Cancelled { get; private set; }
	}
}
