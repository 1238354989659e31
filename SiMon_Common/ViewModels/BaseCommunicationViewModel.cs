/*
 * Base view model that takes one communication service and exposes its dialog, notification and
 * activity-log services. Its helper methods fill in default headers and argument objects before
 * passing work to the notification manager. The "Async" variants await an already completed task
 * and then run synchronously, so they add no real asynchrony. The question helpers create the
 * notification on the calling thread and block on the user's answer only inside Task.Run.
 * Activity-log helpers pass messages, priority and timestamp on unchanged.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.ReturnValues;
using SiMon_Common.Services.Notifications;
using System.Threading.Tasks;
using OneOf.Types;

namespace SiMon_Common.ViewModels;

public class BaseCommunicationViewModel : BaseViewModel
{
	/// <summary>
	/// The messenger is handed to the base class, and the sub-services are copied into properties
	/// once so derived classes need no further lookups.
	/// </summary>
	public BaseCommunicationViewModel(ICommunicationService communicationService)
		: base(communicationService.Messenger)
	{
		Communication = communicationService;
		Dialogs = communicationService.Dialogs;
		Notifications = communicationService.Notifications;
		ActivityLog = communicationService.ActivityLog;
	}

	public ICommunicationService Communication { get; }

	public IBasicDialogService Dialogs { get; }

	public INotificationManagerService Notifications { get; }

	public IActivityLogService ActivityLog { get; }

	/// <summary>
	/// Null args fall back to the headerless preset, so the default header text passed alongside is
	/// not shown.
	/// </summary>
	private static TextNotificationArgs ArgsOrHeaderless(TextNotificationArgs? args = null) => args ?? TextNotificationArgs.Headerless;

	/// <summary>
	/// An empty header goes with headerless args, leaving only the message visible.
	/// </summary>
	protected DeterminedProgressNotificationController ShowDeterminedProgress(string message)
		=> Notifications.ShowDeterminedProgress("", message, NotificationArgs.Headerless);

	/// <summary>
	/// Passes null args, leaving the defaults to the notification manager.
	/// </summary>
	protected DeterminedProgressNotificationController ShowDeterminedProgress(string header, string message)
		=> Notifications.ShowDeterminedProgress(header, message, null);

	/// <summary>
	/// Awaits a completed task only to satisfy the async signature; the controller is produced
	/// synchronously.
	/// </summary>
	protected async Task<DeterminedProgressNotificationController> ShowDeterminedProgressAsync(string header,
		string message)
	{
		await Task.CompletedTask;
		return ShowDeterminedProgress(header, message);
	}

	protected async Task<DeterminedProgressNotificationController> ShowDeterminedProgressAsync(string message)
	{
		await Task.CompletedTask;
		return ShowDeterminedProgress(message);
	}

	protected ProgressNotificationController ShowIndeterminedProgress(string message)
		=> Notifications.ShowIndeterminedProgress("", message, NotificationArgs.Headerless);

	protected ProgressNotificationController ShowIndeterminedProgress(string header, string message)
		=> Notifications.ShowIndeterminedProgress(header, message, null);

	protected async Task<ProgressNotificationController> ShowIndeterminedProgressAsync(string message)
	{
		await Task.CompletedTask;
		return ShowIndeterminedProgress(message);
	}

	protected async Task<ProgressNotificationController> ShowIndeterminedProgressAsync(string header,
		string message)
	{
		await Task.CompletedTask;
		return ShowIndeterminedProgress(header, message);
	}

	/// <summary>
	/// The "Success" label is supplied, but with null args the headerless preset hides it.
	/// </summary>
	protected void ShowSuccess(string message, TextNotificationArgs? args = null)
		=> Notifications.ShowSuccess("Success", message, ArgsOrHeaderless(args));

	protected void ShowSuccess(string header, string message, TextNotificationArgs? args = null)
		=> Notifications.ShowSuccess(header, message, args);

	protected void ShowInformation(string message, TextNotificationArgs? args = null)
		=> Notifications.ShowInformation("Information", message, ArgsOrHeaderless(args));

	protected void ShowInformation(string header, string message, TextNotificationArgs? args = null)
		=> Notifications.ShowInformation(header, message, args);

	/// <summary>
	/// Without args, the headerless preset is used with automatic hiding turned off, so the warning
	/// stays until the user closes it.
	/// </summary>
	protected void ShowWarning(string message, TextNotificationArgs? args = null)
	{
		if(args is null)
		{
			args = TextNotificationArgs.Headerless;
			args.HideAutomatically = false;
		}
		Notifications.ShowWarning("Warning", message, args);
	}

	/// <summary>
	/// Only when args are null does a fresh instance with automatic hiding off get created;
	/// caller-supplied args are passed on unchanged.
	/// </summary>
	protected void ShowWarning(string header, string message, TextNotificationArgs? args = null)
	{
		args ??= new TextNotificationArgs { HideAutomatically = false };
		Notifications.ShowWarning(header, message, args);
	}

	protected void ShowError(string message, TextNotificationArgs? args = null)
	{
		if(args is null)
		{
			args = TextNotificationArgs.Headerless;
			args.HideAutomatically = false;
		}
		Notifications.ShowError("Error", message, args);
	}

	protected void ShowError(string header, string message, TextNotificationArgs? args = null)
	{
		args ??= new TextNotificationArgs { HideAutomatically = false };
		Notifications.ShowError(header, message, args);
	}

	protected async Task ShowInformationAsync(string header, string message, TextNotificationArgs? args = null)
	{
		await Task.CompletedTask;
		Notifications.ShowInformation(header, message, args);
	}

	protected async Task ShowInformationAsync(string message, TextNotificationArgs? args = null)
	{
		await Task.CompletedTask;
		Notifications.ShowInformation("Information", message, ArgsOrHeaderless(args));
	}

	/// <summary>
	/// The NoContent message, when not blank, is appended: "Load failed" with details "empty"
	/// becomes "Load failed: empty".
	/// </summary>
	protected async Task ShowInformationAsync(string message, NoContent noContent)
	{
		await Task.CompletedTask;
		var details = noContent.Message;

		if(!string.IsNullOrWhiteSpace(details))
			message += $": {details}";

		Notifications.ShowInformation("Received no content", message, null);
	}

	protected async Task ShowWarningAsync(string message, TextNotificationArgs? args = null)
	{
		if(args is null)
		{
			args = TextNotificationArgs.Headerless;
			args.HideAutomatically = false;
		}
		await Task.CompletedTask;
		Notifications.ShowWarning("Warning", message, args);
	}

	protected async Task ShowWarningAsync(string header, string message, TextNotificationArgs? args = null)
	{
		args ??= new TextNotificationArgs { HideAutomatically = false };
		await Task.CompletedTask;
		Notifications.ShowWarning(header, message, args);
	}

	/// <summary>
	/// Unlike the synchronous ShowError, null args here yield the plain headerless preset without
	/// switching off automatic hiding.
	/// </summary>
	protected async Task ShowErrorAsync(string message, TextNotificationArgs? args = null)
	{
		await Task.CompletedTask;
		Notifications.ShowError("Error", message, ArgsOrHeaderless(args));
	}

	protected async Task ShowErrorAsync(string header, string message, TextNotificationArgs? args = null)
	{
		await Task.CompletedTask;
		Notifications.ShowError(header, message, args);
	}

	/// <summary>
	/// Delegates with showHeader false, so the default "Error" header is not displayed.
	/// </summary>
	protected async Task ShowErrorAsync(string message, Error<ErrorData> error)
	{
		await ShowErrorAsync("Error", message, error, false);
	}

	protected async Task ShowErrorAsync(string header, string message, Error<ErrorData> error, bool showHeader = true)
	{
		var details = error.Value;

		// An exception in the error data gives exception details, otherwise only the text message
		// is attached.
		NotificationDetails notificationDetails = details.Exception switch
		{
			Exception exc => new ExceptionNotificationDetails(details.Message, exc),
			_ => new TextNotificationDetails(details.Message),
		};

		// Error notifications built from ErrorData always stay visible until dismissed.
		TextNotificationArgs args = new()
		{
			Details = notificationDetails,
			HideAutomatically = false,
			ShowHeader = showHeader
		};

		await Task.CompletedTask;
		Notifications.ShowError(header, message, args);
	}

	protected async Task ShowSuccessAsync(string message, TextNotificationArgs? args = null)
	{
		await Task.CompletedTask;
		Notifications.ShowSuccess("Success", message, ArgsOrHeaderless(args));
	}

	protected async Task ShowSuccessAsync(string header, string message, TextNotificationArgs? args = null)
	{
		await Task.CompletedTask;
		Notifications.ShowSuccess(header, message, args);
	}

	/// <summary>
	/// ShowConfirmCancel runs on the calling thread; only the blocking WaitForSelection is moved to
	/// the thread pool, so the caller is not blocked while the user decides.
	/// </summary>
	protected async Task<QuestionNotificationResult> ShowConfirmCancelAsync(string header, string message,
		NotificationArgs? args)
	{
		return await Task.Run(Notifications.ShowConfirmCancel(header, message, args).WaitForSelection);
	}

	protected async Task<QuestionNotificationResult> ShowConfirmCancelAsync(string header, string message)
	{
		return await Task.Run(Notifications.ShowConfirmCancel(header, message, null).WaitForSelection);
	}

	protected async Task<QuestionNotificationResult> ShowConfirmCancelAsync(string message)
	{
		return await Task.Run(Notifications.ShowConfirmCancel("Confirm?", message, NotificationArgs.Headerless).WaitForSelection);
	}

	protected async Task<QuestionNotificationResult> ShowYesNoCancelAsync(string header, string message,
		NotificationArgs? args)
	{
		return await Task.Run(Notifications.ShowYesNoCancel(header, message, args).WaitForSelection);
	}

	protected async Task<QuestionNotificationResult> ShowYesNoCancelAsync(string header, string message)
	{
		return await Task.Run(Notifications.ShowYesNoCancel(header, message, null).WaitForSelection);
	}

	/// <summary>
	/// Uses the fixed header "Yes, no?" with headerless args, so only the message and buttons
	/// appear.
	/// </summary>
	protected async Task<QuestionNotificationResult> ShowYesNoCancelAsync(string message)
	{
		return await Task.Run(Notifications.ShowYesNoCancel("Yes, no?", message, NotificationArgs.Headerless).WaitForSelection);
	}


	/// <summary>
	/// Splits the logging item into message, priority and timestamp and uses the default
	/// refreshView of true.
	/// </summary>
	protected void AddToActivityLog(clsDateString loggingItem)
		=> AddToActivityLog(loggingItem.StringValue, loggingItem.Priority, loggingItem.Timestamp);

	/// <summary>
	/// A null timestamp and the refresh flag are passed through as they are; any default time is
	/// left to the activity log service.
	/// </summary>
	protected void AddToActivityLog(string loggingMessage,
		MessagePriority priority = MessagePriority.iDefaultList,
		DateTime? timestamp = default, bool refreshView = true)
	{
		ActivityLog.AddToActivityLog(loggingMessage, priority, timestamp, refreshView);
	}

	/// <summary>Create a Progress instance that forwards incoming reports to <see cref="AddToActivityLog(clsDateString)"/>.</summary>
	protected IProgress<clsDateString> GetActivityLogProgress() => new Progress<clsDateString>(AddToActivityLog);
}
