// Stand-in for MahApps.Metro's dialog types (MahApps.Metro.Controls.Dialogs): the base dialog, the custom
// dialog, their settings and results.
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace MahApps.Metro.Controls.Dialogs
{
    public enum MessageDialogStyle
    {
        Affirmative,
        AffirmativeAndNegative,
        AffirmativeAndNegativeAndSingleAuxiliary,
    }

    public enum MessageDialogResult
    {
        Canceled = -1,
        Negative = 0,
        Affirmative = 1,
        FirstAuxiliary = 2,
    }

    public class MetroDialogSettings
    {
        public string AffirmativeButtonText { get; set; } = "OK";

        public string NegativeButtonText { get; set; } = "Cancel";

        public string FirstAuxiliaryButtonText { get; set; } = "Cancel";

        /// <summary>The text that an input dialog starts with.</summary>
        public string DefaultText { get; set; } = "";

        /// <summary>Kept for the callers; dialogs here open and close without animation.</summary>
        public bool AnimateShow { get; set; } = true;

        public bool AnimateHide { get; set; } = true;
    }

    public class LoginDialogSettings : MetroDialogSettings
    {
        public LoginDialogSettings()
        {
            AffirmativeButtonText = "Login";
        }

        public bool ShouldHideUsername { get; set; }

        public Visibility NegativeButtonVisibility { get; set; } = Visibility.Collapsed;

        public Visibility RememberCheckBoxVisibility { get; set; } = Visibility.Collapsed;

        public bool RememberCheckBoxChecked { get; set; }

        public string RememberCheckBoxText { get; set; } = "Remember";
    }

    public class LoginDialogData
    {
        public string Username { get; init; }

        public string Password { get; init; }

        public bool ShouldRemember { get; init; }
    }

    /// <summary>A dialog shown over a MetroWindow by DialogManager; it ends when it is unloaded.</summary>
    public abstract class BaseMetroDialog : ContentControl
    {
        public static readonly DependencyProperty TitleProperty = DependencyProperty.Register(
            nameof(Title), typeof(string), typeof(BaseMetroDialog), new PropertyMetadata(null));

        static BaseMetroDialog()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(BaseMetroDialog), new FrameworkPropertyMetadata(typeof(BaseMetroDialog)));
        }

        public string Title
        {
            get => (string)GetValue(TitleProperty);
            set => SetValue(TitleProperty, value);
        }

        private TaskCompletionSource<object> _Open;

        /// <summary>The window that shows the dialog while it is open.</summary>
        internal Window Host { get; private set; }

        internal void OnShown(Window host)
        {
            Host = host;
            _Open = new TaskCompletionSource<object>();
        }

        internal void OnHidden()
        {
            Host = null;
            _Open?.TrySetResult(null);
        }

        /// <summary>Completes when the dialog is hidden or its window is closed (at once if it is not shown).</summary>
        public Task WaitUntilUnloadedAsync() => _Open?.Task ?? Task.CompletedTask;
    }

    public class CustomDialog : BaseMetroDialog
    {
    }

    /// <summary>The attached property by which a view's DataContext takes part in dialogs of its window.</summary>
    public static class DialogParticipation
    {
        public static readonly DependencyProperty RegisterProperty = DependencyProperty.RegisterAttached(
            "Register", typeof(object), typeof(DialogParticipation), new PropertyMetadata(null));

        public static void SetRegister(DependencyObject element, object context) => element.SetValue(RegisterProperty, context);

        public static object GetRegister(DependencyObject element) => element.GetValue(RegisterProperty);
    }
}
