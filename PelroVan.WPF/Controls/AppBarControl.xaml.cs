/*
 * Hosts one element of XAML content alongside a header title and an app bar visibility flag. Each
 * time the control loads it resets the visibility flag to false, unless the flag is data bound.
 * Its handler for the flyout's opening-finished routed event passes the sender and arguments on
 * through its own plain CLR event, so callers can react without handling the routed event
 * themselves.
 */
#nullable disable
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;

namespace PelroVan.WPF.Controls
{
	/// <summary>
	/// Interaction logic for AppBarControl.xaml
	/// </summary>
	[ContentProperty(nameof(InnerContent))]
	public partial class AppBarControl
	{
		public static readonly DependencyProperty ControlHeaderTitleProperty = DependencyProperty.Register(nameof(ControlHeaderTitle), typeof(string), typeof(AppBarControl), new PropertyMetadata("", ControlHeaderTitlePropertyChanged));
		public static readonly DependencyProperty IsAppBarVisibleProperty = DependencyProperty.Register(nameof(IsAppBarVisible), typeof(bool), typeof(AppBarControl), new PropertyMetadata(false, IsAppBarVisiblePropertyChanged));
		/// <summary>
		/// The ContentProperty attribute makes this the content property, so XAML written between
		/// the control's tags is assigned here. Because the property holds a single
		/// FrameworkElement, several children must be wrapped in a panel first.
		/// </summary>
		public static readonly DependencyProperty InnerContentProperty = DependencyProperty.Register(nameof(InnerContent), typeof(FrameworkElement), typeof(AppBarControl), new PropertyMetadata(null, InnerContentPropertyChanged));

		public AppBarControl()
		{
			InitializeComponent();
		}

		/// <summary>
		/// AppBar is by default not visible
		/// </summary>
		private void Control_Loaded(object sender, RoutedEventArgs e)
		{
			// Runs on every Loaded, which can fire again when the control re-enters a tree. A
			// binding on this property is left to supply the value itself.
			if (!BindingOperations.IsDataBound(this, IsAppBarVisibleProperty))
				SetCurrentValue(IsAppBarVisibleProperty, false);
		}

		#region Dependency properties

		public event RoutedEventHandler? FlyoutOpeningFinished;

		public string ControlHeaderTitle
		{
			get => (string)GetValue(ControlHeaderTitleProperty);
			set => SetValue(ControlHeaderTitleProperty, value);
		}

		private static void ControlHeaderTitlePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
		}

		public bool IsAppBarVisible
		{
			get => (bool)GetValue(IsAppBarVisibleProperty);
			set => SetValue(IsAppBarVisibleProperty, value);
		}

		private static void IsAppBarVisiblePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{

		}

		public FrameworkElement InnerContent
		{
			get => (FrameworkElement)GetValue(InnerContentProperty);
			set => SetValue(InnerContentProperty, value);
		}

		private static void InnerContentPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			if (d is AppBarControl owner && e.NewValue is FrameworkElement element)
			{

			}
		}

		#endregion

		private void Flyout_OpeningFinished(object sender, RoutedEventArgs e)
		{
			// The sender and arguments received are passed on unchanged. With no subscriber, the
			// null-conditional call does nothing.
			FlyoutOpeningFinished?.Invoke(sender, e);
		}
	}
}
