/*
 * Drives SiMon_Common's NotificationManagerService through a private StrongReferenceMessenger,
 * sending the request messages the program uses and checking the manager's Notifications list.
 * Each test gets its own messenger and manager, since xUnit makes a new class instance per test.
 * Auto-hidden, answered and finished notifications leave the list asynchronously, so tests poll
 * with WaitUntil instead of asserting at once.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Services;
using SiMon_Common.Services.Notifications;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// SiMon_Common's NotificationManagerService, driven by the request messages the program sends on its messenger.
    /// </summary>
    public class NotificationTests
    {
        /// <summary>
        /// A strong-reference messenger keeps the manager registered as a recipient for the whole
        /// test.
        /// </summary>
        private readonly StrongReferenceMessenger _Messenger = new StrongReferenceMessenger();
        private readonly NotificationManagerService _Manager;

        public NotificationTests()
        {
            _Manager = new NotificationManagerService(new NotificationDetailHandler(_Messenger), new DefaultDispatcherService(), _Messenger);
        }

        /// <summary>
        /// Polls every 20 ms for up to ten seconds, then asserts once more, so a timeout fails with
        /// the condition still false.
        /// </summary>
        private static async Task WaitUntil(Func<bool> condition)
        {
            var watch = Stopwatch.StartNew();
            while (!condition() && watch.Elapsed < TimeSpan.FromSeconds(10))
                await Task.Delay(20);
            Assert.True(condition());
        }

        [Fact]
        public async Task RequestMessagesShowNotificationsThatGoAwayWhenDone()
        {
            _Messenger.Send(new TextNotificationMessage("Saved", "Profile saved", NotificationType.Success, true, true, true, 50));
            // The notification is in the list as soon as Send returns and later leaves on its own,
            // marked hidden.
            var text = Assert.IsType<TextNotification>(Assert.Single(_Manager.Notifications));
            Assert.Equal(("Saved", "Profile saved", NotificationType.Success), (text.Header, text.Message, text.NotificationType));
            await WaitUntil(() => _Manager.Notifications.Count == 0);
            Assert.True(text.IsHidden);

            // The Send response holds the question and its notification; WaitForSelection runs on
            // another task until SetResultCommand supplies the answer.
            var question = _Messenger.Send(new YesNoCancelNotificationMessage("Delete?", "Delete the profile?")).Response;
            Assert.Same(question.Notification, Assert.Single(_Manager.Notifications));
            var answer = Task.Run(question.WaitForSelection);
            question.Notification.SetResultCommand.Execute(QuestionNotificationResult.Negative);
            // WaitAsync bounds the wait at ten seconds, so a missing answer fails the test instead
            // of hanging it.
            Assert.Equal(QuestionNotificationResult.Negative, await answer.WaitAsync(TimeSpan.FromSeconds(10)));
            await WaitUntil(() => _Manager.Notifications.Count == 0);
        }

        [Fact]
        public void ProgressIsClampedAndAFailedFinishStaysAsError()
        {
            var progress = _Messenger.Send(new DeterminedProgressNotificationMessage("Import", "Importing profiles")).Response;
            // Three of four gives 75 percent, a single value of 250 is clamped to 100, and zero of
            // four gives 0.
            progress.UpdateStatus(3, 4);
            Assert.Equal(75, progress.Notification.CurrentProgress);
            progress.UpdateStatus(250);
            Assert.Equal(100, progress.Notification.CurrentProgress);
            progress.UpdateStatus(0, 4);
            Assert.Equal(0, progress.Notification.CurrentProgress);

            // A failed finish switches the type to Error and drops the header, and the
            // notification stays in the list.
            progress.SetFinished(false, "Import failed");
            Assert.Equal(NotificationType.Error, progress.Notification.NotificationType);
            Assert.False(progress.Notification.HasHeader);
            Assert.Single(_Manager.Notifications);
        }

        [Fact]
        public void BottomToTopPutsTheNewestFirst()
        {
            // With BottomToTop each new notification is inserted first, so Second comes before
            // First; HideAutomatically false keeps both in the list.
            _Manager.InsertDirection = NotificationManagerInsertDirection.BottomToTop;
            _Manager.ShowInformation("First", "1", new TextNotificationArgs { HideAutomatically = false });
            _Manager.ShowWarning("Second", "2", new TextNotificationArgs { HideAutomatically = false });
            Assert.Equal(new[] { "Second", "First" }, new[] { _Manager.Notifications[0].Header, _Manager.Notifications[1].Header });
        }

        [Fact]
        public async Task CustomDetailsRunTheirActionThenTheNotificationGoes()
        {
            bool ran = false;
            // The Task is created unstarted; ShowDetailsCommand runs it, and the notification then
            // leaves the list.
            var details = new CustomActionNotificationDetails(new Task(() => ran = true));
            _Manager.ShowError("Error", "Connection lost", new TextNotificationArgs { Details = details, HideAutomatically = false });
            var notification = Assert.Single(_Manager.Notifications);

            notification.ShowDetailsCommand.Execute(null);

            await WaitUntil(() => _Manager.Notifications.Count == 0);
            Assert.True(ran);
        }
    }
}
