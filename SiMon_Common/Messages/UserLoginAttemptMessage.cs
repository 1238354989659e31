/*
 * Reports the outcome of a user login attempt. It carries the profile, whether the attempt
 * succeeded, an optional websocket, a startup schema, a user XAML tag and a theme, or a reason for
 * failure. The public constructor suits successful or general results. UnsuccessfulLogin builds a
 * failure that carries a reason.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages
{
	public class UserLoginAttemptMessage : IMessage
	{
		public bool WasSuccessful { get; private set; }
		public IWebsocket? ResultingSocket { get; private set; }
		public clsUserProfile Profile { get; private set; }
		public string StartupSchema { get; private set; }
		public string UserXamlTag { get; private set; }
		public CurrentAppTheme AppTheme { get; private set; }
		public UnsuccessfulHostRequestReason UnsuccessfulHostRequestReason { get; private set; }

		private UserLoginAttemptMessage()
		{
		}

		/// <summary>
		/// Leaves UnsuccessfulHostRequestReason at its default enum value; the theme defaults to
		/// Dark.
		/// </summary>
		public UserLoginAttemptMessage(clsUserProfile profile, bool successful, IWebsocket? socket = null,
			string startupSchema = "", string userXamlTag = "", CurrentAppTheme theme = CurrentAppTheme.Dark)

		{
			Profile = profile;
			WasSuccessful = successful;
			ResultingSocket = socket;
			StartupSchema = startupSchema;
			UserXamlTag = userXamlTag;
			AppTheme = theme;
		}

		/// <summary>
		/// Uses the private constructor. ResultingSocket, StartupSchema and UserXamlTag stay null
		/// rather than empty, and AppTheme takes the enum default, not Dark.
		/// </summary>
		public static UserLoginAttemptMessage UnsuccessfulLogin(clsUserProfile profile, UnsuccessfulHostRequestReason reason)
		{
			return new UserLoginAttemptMessage
			{
				Profile = profile,
				WasSuccessful = false,
				UnsuccessfulHostRequestReason = reason
			};
		}
	}
}
