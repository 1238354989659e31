/*
 * Places a toolbox toggle button at one of eight edge positions. The change callback of the
 * ButtonAlignment dependency property turns the chosen position into four plain CLR layout
 * properties: horizontal alignment, vertical alignment, border thickness and margin. Those
 * properties raise INotifyPropertyChanged through SetProperty. The constructor also reads a
 * background brush from the control's resources once InitializeComponent has loaded the XAML.
 */
#nullable disable
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PelroVan.WPF.Controls
{
	/// <summary>
	/// Interaction logic for AppBarControlToggleButton.xaml
	/// </summary>
	public partial class AppBarControlToggleButton : INotifyPropertyChanged
	{
		public static readonly DependencyProperty IsToolboxVisibleProperty = DependencyProperty.Register(
			nameof(IsToolboxVisible), typeof(bool), typeof(AppBarControlToggleButton),
			new PropertyMetadata(false, IsToolboxVisiblePropertyChanged));

		public static readonly DependencyProperty ButtonTextProperty = DependencyProperty.Register(
			nameof(ButtonText), typeof(string), typeof(AppBarControlToggleButton),
			new PropertyMetadata("Open toolbox", ButtonTextPropertyChanged));

		public static readonly DependencyProperty ButtonAlignmentProperty = DependencyProperty.Register(
			nameof(ButtonAlignment), typeof(AppBarControlToggleButtonAlignment), typeof(AppBarControlToggleButton),
			new PropertyMetadata(AppBarControlToggleButtonAlignment.RightBottom, ButtonAlignmentPropertyChanged));

		/// <summary>
		/// Starts with an empty handler attached, so the event already has a subscriber when the
		/// control is constructed.
		/// </summary>
		public event PropertyChangedEventHandler? PropertyChanged = new PropertyChangedEventHandler((_, _) => { });

		/// <summary>
		/// These four layout defaults equal the RightBottom branch of the alignment callback, which
		/// is also the registered default of ButtonAlignment. WPF does not invoke a
		/// property-changed callback for the metadata default, so the fields must already hold that
		/// layout.
		/// </summary>
		private HorizontalAlignment _HorizontalButtonAlignment = HorizontalAlignment.Right;
		private VerticalAlignment _VerticalButtonAlignment = VerticalAlignment.Bottom;
		private Thickness _InnerBorderThickness = new Thickness(1, 1, 0, 1);
		private Thickness _ButtonPositionMargin = new Thickness(0, 40, 0, 40);
		private Brush _BackgroundBrush = Brushes.Transparent;

		public AppBarControlToggleButton()
		{
			InitializeComponent();
			// The key is looked up after InitializeComponent so that dictionaries declared in the
			// XAML are present. The value is written straight to the field, so no PropertyChanged
			// is raised. If the entry is missing or is not a Brush, the field becomes null in
			// place of Transparent.
			_BackgroundBrush = Resources["MahApps.Metro.Accent4"] as Brush;
		}

		public HorizontalAlignment HorizontalButtonAlignment
		{
			get => _HorizontalButtonAlignment;
			set => SetProperty(ref _HorizontalButtonAlignment, value);
		}

		public VerticalAlignment VerticalButtonAlignment
		{
			get => _VerticalButtonAlignment;
			set => SetProperty(ref _VerticalButtonAlignment, value);
		}

		public Thickness InnerBorderThickness
		{
			get => _InnerBorderThickness;
			set => SetProperty(ref _InnerBorderThickness, value);
		}

		public Thickness ButtonPositionMargin
		{
			get => _ButtonPositionMargin;
			set => SetProperty(ref _ButtonPositionMargin, value);
		}

		public Brush BackgroundBrush
		{
			get => _BackgroundBrush;
			set => SetProperty(ref _BackgroundBrush, value);
		}

		public bool IsToolboxVisible
		{
			get => (bool)GetValue(IsToolboxVisibleProperty);
			set => SetValue(IsToolboxVisibleProperty, value);
		}

		private static void IsToolboxVisiblePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{

		}

		public string ButtonText
		{
			get => (string)GetValue(ButtonTextProperty);
			set => SetValue(ButtonTextProperty, value);
		}

		private static void ButtonTextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{

		}

		public AppBarControlToggleButtonAlignment ButtonAlignment
		{
			get => (AppBarControlToggleButtonAlignment)GetValue(ButtonAlignmentProperty);
			set => SetValue(ButtonAlignmentProperty, value);
		}

		private static void ButtonAlignmentPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			// Both guards return without changing anything, whether the owner is of another type
			// or the new value is not the enum.
			if (d is not AppBarControlToggleButton appBarControlToggleButton)
				return;

			if (e.NewValue is not AppBarControlToggleButtonAlignment alignment)
				return;

			// Each placement sets all four layout properties. In Thickness order (left, top,
			// right, bottom), the border side set to 0 is the edge named first; for example,
			// LeftTop gives (0,1,1,1). Placements on the top or bottom edge get a horizontal
			// margin of 30. Placements on the left or right edge get a vertical margin of 40. A
			// value outside the listed cases leaves the current layout unchanged.
			switch (alignment)
			{
				case AppBarControlToggleButtonAlignment.TopLeft:
					appBarControlToggleButton.HorizontalButtonAlignment = HorizontalAlignment.Left;
					appBarControlToggleButton.VerticalButtonAlignment = VerticalAlignment.Top;
					appBarControlToggleButton.InnerBorderThickness = new Thickness(1, 0, 1, 1);
					appBarControlToggleButton.ButtonPositionMargin = new Thickness(30, 0, 30, 0);
					break;
				case AppBarControlToggleButtonAlignment.BottomRight:
					appBarControlToggleButton.HorizontalButtonAlignment = HorizontalAlignment.Right;
					appBarControlToggleButton.VerticalButtonAlignment = VerticalAlignment.Bottom;
					appBarControlToggleButton.InnerBorderThickness = new Thickness(1, 1, 1, 0);
					appBarControlToggleButton.ButtonPositionMargin = new Thickness(30, 0, 30, 0);
					break;
				case AppBarControlToggleButtonAlignment.BottomLeft:
					appBarControlToggleButton.HorizontalButtonAlignment = HorizontalAlignment.Left;
					appBarControlToggleButton.VerticalButtonAlignment = VerticalAlignment.Bottom;
					appBarControlToggleButton.InnerBorderThickness = new Thickness(1, 1, 1, 0);
					appBarControlToggleButton.ButtonPositionMargin = new Thickness(30, 0, 30, 0);
					break;
				case AppBarControlToggleButtonAlignment.TopRight:
					appBarControlToggleButton.HorizontalButtonAlignment = HorizontalAlignment.Right;
					appBarControlToggleButton.VerticalButtonAlignment = VerticalAlignment.Top;
					appBarControlToggleButton.InnerBorderThickness = new Thickness(1, 0, 1, 1);
					appBarControlToggleButton.ButtonPositionMargin = new Thickness(30, 0, 30, 0);
					break;
				case AppBarControlToggleButtonAlignment.LeftTop:
					appBarControlToggleButton.HorizontalButtonAlignment = HorizontalAlignment.Left;
					appBarControlToggleButton.VerticalButtonAlignment = VerticalAlignment.Top;
					appBarControlToggleButton.InnerBorderThickness = new Thickness(0, 1, 1, 1);
					appBarControlToggleButton.ButtonPositionMargin = new Thickness(0, 40, 0, 40);
					break;
				case AppBarControlToggleButtonAlignment.LeftBottom:
					appBarControlToggleButton.HorizontalButtonAlignment = HorizontalAlignment.Left;
					appBarControlToggleButton.VerticalButtonAlignment = VerticalAlignment.Bottom;
					appBarControlToggleButton.InnerBorderThickness = new Thickness(0, 1, 1, 1);
					appBarControlToggleButton.ButtonPositionMargin = new Thickness(0, 40, 0, 40);
					break;
				// Going from the default RightBottom to RightTop changes only
				// VerticalButtonAlignment, from Bottom to Top. The other three setters receive
				// equal values, so only one PropertyChanged is raised.
				case AppBarControlToggleButtonAlignment.RightTop:
					appBarControlToggleButton.HorizontalButtonAlignment = HorizontalAlignment.Right;
					appBarControlToggleButton.VerticalButtonAlignment = VerticalAlignment.Top;
					appBarControlToggleButton.InnerBorderThickness = new Thickness(1, 1, 0, 1);
					appBarControlToggleButton.ButtonPositionMargin = new Thickness(0, 40, 0, 40);
					break;
				case AppBarControlToggleButtonAlignment.RightBottom:
					appBarControlToggleButton.HorizontalButtonAlignment = HorizontalAlignment.Right;
					appBarControlToggleButton.VerticalButtonAlignment = VerticalAlignment.Bottom;
					appBarControlToggleButton.InnerBorderThickness = new Thickness(1, 1, 0, 1);
					appBarControlToggleButton.ButtonPositionMargin = new Thickness(0, 40, 0, 40);
					break;
			}
		}

		/// <summary>
		/// The optional name is filled with the calling member's name. SetProperty passes on the
		/// property name it captured itself.
		/// </summary>
		protected void OnPropertyChanged([CallerMemberName] string property = "")
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(property));
		}

		/// <summary>
		/// Values are compared with object.Equals, so enum and Thickness values match by value, and
		/// an equal value returns without notification. The field is assigned before the event is
		/// raised, so handlers read the new value. An exception thrown by a handler is written to
		/// debug output and not rethrown, and the field stays updated.
		/// </summary>
		protected void SetProperty<T>(ref T property, T value, [CallerMemberName] string propertyName = "")
		{
			try
			{
				if (Equals(property, value))
					return;

				property = value;
				OnPropertyChanged(propertyName);
			}
			catch (Exception ex)
			{
				Debug.WriteLine(ex);
			}
		}
	}
}
