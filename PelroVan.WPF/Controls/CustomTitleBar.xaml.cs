/*
 * Code-behind for a title bar control that acts on a host Window given through the Window
 * dependency property. Its minimize, maximize/restore and close buttons either set WindowState on
 * that window or call Close. On the first Loaded event it subscribes to the window's StateChanged
 * and then keeps MaximizeButton and RestoreButton in step with the window state. Window must be
 * set before Loaded fires, because only the Loaded handler subscribes. The back and forward button
 * flags and commands are exposed as dependency properties.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaction logic for CustomTitleBar.xaml
    /// </summary>
    public partial class CustomTitleBar : UserControl
    {
        public CustomTitleBar()
        {
            // Creates the named elements, including MaximizeButton and RestoreButton, which the
            // handlers below use directly.
            InitializeComponent();

            // Window is read on Loaded rather than here, because a value supplied from markup or a
            // binding is not yet present in the constructor.
            Loaded += CustomTitleBar_Loaded;
        }

        #region Window
        /// <summary>
        /// Registered with a default of null; every button handler and the state tracking act on
        /// this window.
        /// </summary>
        public static readonly DependencyProperty WindowProperty = DependencyProperty.Register( nameof(Window), typeof(Window), typeof(CustomTitleBar), new PropertyMetadata(null, WindowPropertyChanged ) );
        public Window Window
        {
            get => (Window)GetValue(WindowProperty);
            set => SetValue(WindowProperty, value);
        }

        #region event handlers
        private void CustomTitleBar_Loaded(object sender, RoutedEventArgs e)
        {
            // Unsubscribing first means a control that is loaded again subscribes to StateChanged
            // only once. It also means a Window that was null at this point is never hooked up
            // later.
            Loaded -= CustomTitleBar_Loaded;
            if (Window != null)
            {
                Window.StateChanged += Window_StateChanged;
                // Syncs right away because the window may already be maximized, and StateChanged
                // only reports later changes.
                RefreshMaximizeRestoreButton();
            }
        }

        /// <summary>
        /// Precondition for this and the other click handlers: Window is non-null, otherwise
        /// dereferencing it throws NullReferenceException.
        /// </summary>
        private void OnMinimizeButtonClick(object sender, RoutedEventArgs e)
        {
            Window.WindowState= WindowState.Minimized;
        }
        private void OnMaximizeRestoreButtonClick(object sender, RoutedEventArgs e)
        {
            // Maximized goes to Normal. Normal or Minimized goes to Maximized, so restoring from
            // minimized through this button maximizes the window.
            if (Window.WindowState == WindowState.Maximized)
            {
                Window.WindowState = WindowState.Normal;
            }
            else
            {
                Window.WindowState = WindowState.Maximized;
            }
        }
        private void OnCloseButtonClick(object sender, RoutedEventArgs e)
        {
            Window.Close();
        }

        /// <summary>
        /// Keeps exactly one of the two buttons visible. For example, a maximized window shows
        /// RestoreButton. Collapsed rather than Hidden means the absent button takes no layout
        /// space.
        /// </summary>
        private void RefreshMaximizeRestoreButton()
        {
            if (Window.WindowState == WindowState.Maximized)
            {
                MaximizeButton.Visibility = Visibility.Collapsed;
                RestoreButton.Visibility = Visibility.Visible;
            }
            else
            {
                MaximizeButton.Visibility = Visibility.Visible;
                RestoreButton.Visibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Raised after every WindowState change, including changes not made through these buttons,
        /// so the visible button stays correct.
        /// </summary>
        private void Window_StateChanged(object sender, EventArgs e)
        {
            RefreshMaximizeRestoreButton();
        }
        #endregion

        #region handler
        private static void WindowPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is CustomTitleBar ctrl && e.NewValue is Window wnd)
            {
            }
        }

        #endregion
        #endregion
        #region Back and forward buttons

        /// <summary>
        /// Defaults to true, so the back button is on unless set otherwise.
        /// </summary>
        public static readonly DependencyProperty HasBackButtonProperty = DependencyProperty.Register(nameof(HasBackButton), typeof(bool), typeof(CustomTitleBar), new PropertyMetadata(true, HasBackButtonPropertyChanged ));
        public bool HasBackButton
        {
            get => (bool)GetValue(HasBackButtonProperty);
            set => SetValue(HasBackButtonProperty, value);
        }

        private static void HasBackButtonPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is CustomTitleBar ctrl && e.NewValue is bool b)
            {
            }
        }

        /// <summary>
        /// Defaults to true, matching HasBackButton.
        /// </summary>
        public static readonly DependencyProperty IsBackButtonEnabledProperty = DependencyProperty.Register(nameof(IsBackButtonEnabled), typeof(bool), typeof(CustomTitleBar), new PropertyMetadata(true, IsBackButtonEnabledPropertyChanged ));
        public bool IsBackButtonEnabled
        {
            get => (bool)GetValue(IsBackButtonEnabledProperty);
            set => SetValue(IsBackButtonEnabledProperty, value);
        }

        private static void IsBackButtonEnabledPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is CustomTitleBar ctrl && e.NewValue is bool b)
            {
            }
        }

        /// <summary>
        /// Defaults to null, meaning no command until one is bound or assigned.
        /// </summary>
        public static readonly DependencyProperty BackButtonCommandProperty = DependencyProperty.Register(nameof(BackButtonCommand), typeof(ICommand), typeof(CustomTitleBar), new PropertyMetadata(null, BackButtonCommandPropertyChanged ));
        public ICommand BackButtonCommand
        {
            get => (ICommand)GetValue(BackButtonCommandProperty);
            set => SetValue(BackButtonCommandProperty, value);
        }

        private static void BackButtonCommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is CustomTitleBar ctrl && e.NewValue is ICommand cmd)
            {
            }
        }
        /// <summary>
        /// Forward settings default to false for both presence and enabled state, the opposite of
        /// the back button defaults.
        /// </summary>
        public static readonly DependencyProperty HasForwardButtonProperty = DependencyProperty.Register(nameof(HasForwardButton), typeof(bool), typeof(CustomTitleBar), new PropertyMetadata(false, HasForwardButtonPropertyChanged ));
        public bool HasForwardButton
        {
            get => (bool)GetValue(HasForwardButtonProperty);
            set => SetValue(HasForwardButtonProperty, value);
        }
        private static void HasForwardButtonPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is CustomTitleBar ctrl && e.NewValue is bool b)
            {
            }
        }
        public static readonly DependencyProperty IsForwardButtonEnabledProperty = DependencyProperty.Register(nameof(IsForwardButtonEnabled), typeof(bool), typeof(CustomTitleBar), new PropertyMetadata(false, IsForwardButtonEnabledPropertyChanged ));
        public bool IsForwardButtonEnabled
        {
            get => (bool)GetValue(IsForwardButtonEnabledProperty);
            set => SetValue(IsForwardButtonEnabledProperty, value);
        }
        private static void IsForwardButtonEnabledPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is CustomTitleBar ctrl && e.NewValue is bool b)
            {
            }
        }

        /// <summary>
        /// Defaults to null, like BackButtonCommand.
        /// </summary>
        public static readonly DependencyProperty ForwardButtonCommandProperty = DependencyProperty.Register(nameof(ForwardButtonCommand), typeof(ICommand), typeof(CustomTitleBar), new PropertyMetadata(null, ForwardButtonCommandPropertyChanged )); 
        public ICommand ForwardButtonCommand
        {
            get => (ICommand)GetValue(ForwardButtonCommandProperty);
            set => SetValue(ForwardButtonCommandProperty, value);
        }
        private static void ForwardButtonCommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is CustomTitleBar ctrl && e.NewValue is ICommand cmd)
            {
            }
        }
        #endregion
    }
}
