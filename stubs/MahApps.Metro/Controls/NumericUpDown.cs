// Stand-in for MahApps.Metro's NumericUpDown (and StringUpDown): a number box with up and down buttons that
// change Value by Interval within Minimum..Maximum and raise ValueIncremented / ValueDecremented.
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace MahApps.Metro.Controls
{
    public delegate void NumericUpDownChangedRoutedEventHandler(object sender, NumericUpDownChangedRoutedEventArgs args);

    public class NumericUpDownChangedRoutedEventArgs : RoutedEventArgs
    {
        public NumericUpDownChangedRoutedEventArgs(RoutedEvent routedEvent, double interval) : base(routedEvent) => Interval = interval;

        public double Interval { get; set; }
    }

    public class NumericUpDown : Control
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
            nameof(Value), typeof(double?), typeof(NumericUpDown),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnValueChanged, CoerceValue));

        public static readonly DependencyProperty MinimumProperty = DependencyProperty.Register(
            nameof(Minimum), typeof(double), typeof(NumericUpDown), new PropertyMetadata(double.MinValue));

        public static readonly DependencyProperty MaximumProperty = DependencyProperty.Register(
            nameof(Maximum), typeof(double), typeof(NumericUpDown), new PropertyMetadata(double.MaxValue));

        public static readonly DependencyProperty IntervalProperty = DependencyProperty.Register(
            nameof(Interval), typeof(double), typeof(NumericUpDown), new PropertyMetadata(1d));

        public static readonly RoutedEvent ValueIncrementedEvent = EventManager.RegisterRoutedEvent(
            nameof(ValueIncremented), RoutingStrategy.Bubble, typeof(NumericUpDownChangedRoutedEventHandler), typeof(NumericUpDown));

        public static readonly RoutedEvent ValueDecrementedEvent = EventManager.RegisterRoutedEvent(
            nameof(ValueDecremented), RoutingStrategy.Bubble, typeof(NumericUpDownChangedRoutedEventHandler), typeof(NumericUpDown));

        private TextBox _TextBox;

        static NumericUpDown()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(NumericUpDown), new FrameworkPropertyMetadata(typeof(NumericUpDown)));
        }

        public double? Value
        {
            get => (double?)GetValue(ValueProperty);
            set => SetValue(ValueProperty, value);
        }

        public double Minimum
        {
            get => (double)GetValue(MinimumProperty);
            set => SetValue(MinimumProperty, value);
        }

        public double Maximum
        {
            get => (double)GetValue(MaximumProperty);
            set => SetValue(MaximumProperty, value);
        }

        public double Interval
        {
            get => (double)GetValue(IntervalProperty);
            set => SetValue(IntervalProperty, value);
        }

        public event NumericUpDownChangedRoutedEventHandler ValueIncremented
        {
            add => AddHandler(ValueIncrementedEvent, value);
            remove => RemoveHandler(ValueIncrementedEvent, value);
        }

        public event NumericUpDownChangedRoutedEventHandler ValueDecremented
        {
            add => AddHandler(ValueDecrementedEvent, value);
            remove => RemoveHandler(ValueDecrementedEvent, value);
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // One Click gives one step; the MahApps control uses repeat buttons that keep
            // stepping, and speed up, while held down.
            if (GetTemplateChild("PART_Up") is ButtonBase up) up.Click += (_, _) => Step(ValueIncrementedEvent, Interval);
            if (GetTemplateChild("PART_Down") is ButtonBase down) down.Click += (_, _) => Step(ValueDecrementedEvent, -Interval);
            _TextBox = GetTemplateChild("PART_TextBox") as TextBox;
            if (_TextBox is null) return;
            _TextBox.LostFocus += (_, _) => ReadText();
            ShowValue();
        }

        /// <summary>Raises the event first; a handler that marks it handled keeps Value as it is.</summary>
        private void Step(RoutedEvent routedEvent, double change)
        {
            var args = new NumericUpDownChangedRoutedEventArgs(routedEvent, Math.Abs(change));
            RaiseEvent(args);
            // A handler can set args.Interval, but this stub still steps by the button's own
            // change; the MahApps control steps by the Interval the args hold after the handlers
            // ran.
            if (!args.Handled) Value = (Value ?? 0d) + change;
        }

        private void ReadText()
        {
            if (double.TryParse(_TextBox.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out var value)) Value = value;
            else if (string.IsNullOrWhiteSpace(_TextBox.Text)) Value = null;
            ShowValue();
        }

        private void ShowValue()
        {
            if (_TextBox is not null) _TextBox.Text = Value?.ToString(CultureInfo.CurrentCulture) ?? "";
        }

        private static void OnValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) => ((NumericUpDown)d).ShowValue();

        private static object CoerceValue(DependencyObject d, object value)
        {
            var control = (NumericUpDown)d;
            return value is double number ? Math.Max(control.Minimum, Math.Min(control.Maximum, number)) : value;
        }
    }

    /// <summary>The up-down box that the date and time parts use; it works like NumericUpDown.</summary>
    public class StringUpDown : NumericUpDown
    {
    }
}
