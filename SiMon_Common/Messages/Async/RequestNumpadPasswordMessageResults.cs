/*
 * Reply to the numpad password request: either a cancelled marker or the entered password. The
 * password may itself be null, so check Cancelled first.
 */
namespace SiMon_Common.Messages.Async
{
	public class RequestNumpadPasswordMessageResults
	{
		public static RequestNumpadPasswordMessageResults CancelledResult => new()
		{
			Cancelled = true
		};

		private RequestNumpadPasswordMessageResults()
		{
		}

		public RequestNumpadPasswordMessageResults(string? password)
		{
			Password = password;
		}

		public string? Password { get; }
		public bool Cancelled { get; private set; }
	}
}
