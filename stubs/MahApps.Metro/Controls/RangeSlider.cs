// Stand-in for MahApps.Metro's RangeSlider: a horizontal slider with two thumbs, LowerValue <= UpperValue
// within Minimum..Maximum, ticks every TickFrequency, and a changed event for each value.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace MahApps.Metro.Controls
{
    /// <summary>
    /// Lays out only horizontally; the MahApps RangeSlider also has an Orientation property for a
    /// vertical slider.
    /// </summary>
    public class RangeSlider : RangeBase
    {
        public static readonly DependencyProperty LowerValueProperty = DependencyProperty.Register(
            nameof(LowerValue), typeof(double), typeof(RangeSlider),
            new FrameworkPropertyMetadata(0d, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnLowerValueChanged, CoerceLowerValue));

        public static readonly DependencyProperty UpperValueProperty = DependencyProperty.Register(
            nameof(UpperValue), typeof(double), typeof(RangeSlider),
            new FrameworkPropertyMetadata(0d, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnUpperValueChanged, CoerceUpperValue));

        public static readonly DependencyProperty TickFrequencyProperty = Slider.TickFrequencyProperty.AddOwner(typeof(RangeSlider));

        public static readonly RoutedEvent LowerValueChangedEvent = EventManager.RegisterRoutedEvent(
            nameof(LowerValueChanged), RoutingStrategy.Bubble, typeof(RoutedPropertyChangedEventHandler<double>), typeof(RangeSlider));

        public static readonly RoutedEvent UpperValueChangedEvent = EventManager.RegisterRoutedEvent(
            nameof(UpperValueChanged), RoutingStrategy.Bubble, typeof(RoutedPropertyChangedEventHandler<double>), typeof(RangeSlider));

        private FrameworkElement _Track;
        private Thumb _LowerThumb;
        private Thumb _UpperThumb;
        private FrameworkElement _Range;

        static RangeSlider()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(RangeSlider), new FrameworkPropertyMetadata(typeof(RangeSlider)));
            MaximumProperty.OverrideMetadata(typeof(RangeSlider), new FrameworkPropertyMetadata(100d));
        }

        public RangeSlider()
        {
            SizeChanged += (_, _) => PlaceThumbs();
        }

        public double LowerValue
        {
            get => (double)GetValue(LowerValueProperty);
            set => SetValue(LowerValueProperty, value);
        }

        public double UpperValue
        {
            get => (double)GetValue(UpperValueProperty);
            set => SetValue(UpperValueProperty, value);
        }

        public double TickFrequency
        {
            get => (double)GetValue(TickFrequencyProperty);
            set => SetValue(TickFrequencyProperty, value);
        }

        public event RoutedPropertyChangedEventHandler<double> LowerValueChanged
        {
            add => AddHandler(LowerValueChangedEvent, value);
            remove => RemoveHandler(LowerValueChangedEvent, value);
        }

        public event RoutedPropertyChangedEventHandler<double> UpperValueChanged
        {
            add => AddHandler(UpperValueChangedEvent, value);
            remove => RemoveHandler(UpperValueChangedEvent, value);
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            _Track = GetTemplateChild("PART_Track") as FrameworkElement;
            _Range = GetTemplateChild("PART_Range") as FrameworkElement;
            _LowerThumb = GetTemplateChild("PART_LowerThumb") as Thumb;
            _UpperThumb = GetTemplateChild("PART_UpperThumb") as Thumb;
            // Only the two end thumbs can be dragged; the MahApps slider can also move the whole
            // range by dragging the part between the thumbs, and raises RangeSelectionChanged,
            // which this stub lacks.
            if (_LowerThumb is not null) _LowerThumb.DragDelta += (_, e) => LowerValue += ToValueChange(e.HorizontalChange);
            if (_UpperThumb is not null) _UpperThumb.DragDelta += (_, e) => UpperValue += ToValueChange(e.HorizontalChange);
            PlaceThumbs();
        }

        protected override void OnMinimumChanged(double oldMinimum, double newMinimum)
        {
            base.OnMinimumChanged(oldMinimum, newMinimum);
            CoerceValues();
        }

        protected override void OnMaximumChanged(double oldMaximum, double newMaximum)
        {
            base.OnMaximumChanged(oldMaximum, newMaximum);
            CoerceValues();
        }

        private void CoerceValues()
        {
            CoerceValue(LowerValueProperty);
            CoerceValue(UpperValueProperty);
            PlaceThumbs();
        }

        /// <summary>Pixels the thumbs can travel: the track width less one thumb.</summary>
        private double TravelWidth => Math.Max(0d, (_Track?.ActualWidth ?? 0d) - (_LowerThumb?.ActualWidth ?? 0d));

        private double ToValueChange(double pixels) => TravelWidth <= 0d ? 0d : pixels / TravelWidth * (Maximum - Minimum);

        private double ToPixels(double value) => Maximum <= Minimum ? 0d : (value - Minimum) / (Maximum - Minimum) * TravelWidth;

        private void PlaceThumbs()
        {
            if (_LowerThumb is null || _UpperThumb is null) return;
            var lower = ToPixels(LowerValue);
            var upper = ToPixels(UpperValue);
            Canvas.SetLeft(_LowerThumb, lower);
            Canvas.SetLeft(_UpperThumb, upper);
            if (_Range is null) return;
            Canvas.SetLeft(_Range, lower + _LowerThumb.ActualWidth / 2);
            _Range.Width = Math.Max(0d, upper - lower);
        }

        private static object CoerceLowerValue(DependencyObject d, object value)
        {
            var slider = (RangeSlider)d;
            return Math.Max(slider.Minimum, Math.Min((double)value, Math.Min(slider.UpperValue, slider.Maximum)));
        }

        private static object CoerceUpperValue(DependencyObject d, object value)
        {
            var slider = (RangeSlider)d;
            return Math.Min(slider.Maximum, Math.Max((double)value, Math.Max(slider.LowerValue, slider.Minimum)));
        }

        private static void OnLowerValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var slider = (RangeSlider)d;
            slider.CoerceValue(UpperValueProperty);
            slider.PlaceThumbs();
            slider.RaiseEvent(new RoutedPropertyChangedEventArgs<double>((double)e.OldValue, (double)e.NewValue, LowerValueChangedEvent));
        }

        private static void OnUpperValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var slider = (RangeSlider)d;
            slider.CoerceValue(LowerValueProperty);
            slider.PlaceThumbs();
            slider.RaiseEvent(new RoutedPropertyChangedEventArgs<double>((double)e.OldValue, (double)e.NewValue, UpperValueChangedEvent));
        }
    }
}
