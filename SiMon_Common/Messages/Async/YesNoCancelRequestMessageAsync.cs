/*
 * A yes/no/cancel question carrying a title, a message and an identifier string. It also controls
 * button focus, a "don't ask me again" option and an icon. The reply pairs the dialog result with
 * the recipient's "don't ask again" choice.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class YesNoCancelRequestMessageAsync : AsyncRequestMessage<YesNoCancelMessageResults>, IMessage
	{
		/// <summary>
		/// By default the negative button has focus, the "don't ask again" option is hidden and the
		/// Question icon is used.
		/// </summary>
		public YesNoCancelRequestMessageAsync(string title, string message, string messageIdentifier,
											  YesNoCancelDialogButtonFocus buttonFocus = YesNoCancelDialogButtonFocus.Negative,
											  bool showDontAskMeAgain = false, DialogIconKind iconKind = DialogIconKind.Question) : base()
		{
			Title = title;
			Message = message;
			MessageIdentifier = messageIdentifier;
			ButtonFocus = buttonFocus;
			ShowDontAskMeAgain = showDontAskMeAgain;
			IconKind = iconKind;
		}

		public string MessageIdentifier { get; }
		public string Title { get; }
		public string Message { get; }
		public YesNoCancelDialogButtonFocus ButtonFocus { get; }
		public bool ShowDontAskMeAgain { get; }
		public DialogIconKind IconKind { get; }
	}

	/// <summary>
	/// Has no cancelled factory; a cancel is expressed through Result. DontAskMeAgain defaults to
	/// false.
	/// </summary>
	public class YesNoCancelMessageResults
	{
		public YesNoCancelMessageResults(YesNoCancelDialogResult dialogResult, bool dontAskMeAgain = false)
		{
			Result = dialogResult;
			DontAskMeAgain = dontAskMeAgain;
		}

		public YesNoCancelDialogResult Result { get; }
		public bool DontAskMeAgain { get; }
	}
}
