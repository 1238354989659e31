/*
 * Asks a recipient for a password, with a title and message to show. The reply carries the
 * password and a flag for remembering it, or a cancelled marker.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class RequestPasswordMessageAsync : AsyncRequestMessage<RequestPasswordMessageResults>, IMessage
	{
		public RequestPasswordMessageAsync(string title, string message) : base()
		{
			Title = title;
			Message = message;
		}

		public string Title { get; }
		public string Message { get; }
	}

	public class RequestPasswordMessageResults
	{
		/// <summary>
		/// A new instance is built on each access, with Password null and ShouldRemember false, so
		/// check Cancelled before using either.
		/// </summary>
		public static RequestPasswordMessageResults CancelledResult => new()
		{
			Cancelled = true
		};

		private RequestPasswordMessageResults()
		{
		}

		/// <summary>
		/// Result for confirmed input; Cancelled stays false.
		/// </summary>
		public RequestPasswordMessageResults(string password, bool shouldRemember)
		{
			Password = password;
			ShouldRemember = shouldRemember;
		}

		public string Password { get; }
		public bool ShouldRemember { get; }
		public bool Cancelled { get; private set; }
	}
}
