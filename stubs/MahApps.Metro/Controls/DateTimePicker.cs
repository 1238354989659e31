// Stand-in for MahApps.Metro's DateTimePicker: a DatePicker for the day and a text box for the time of day,
// together giving SelectedDateTime (formatted and read with Culture).
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace MahApps.Metro.Controls
{
    public class DateTimePicker : Control
    {
        public static readonly DependencyProperty SelectedDateTimeProperty = DependencyProperty.Register(
            nameof(SelectedDateTime), typeof(DateTime?), typeof(DateTimePicker),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSelectedDateTimeChanged));

        public static readonly DependencyProperty CultureProperty = DependencyProperty.Register(
            nameof(Culture), typeof(CultureInfo), typeof(DateTimePicker), new PropertyMetadata(null, OnDisplayChanged));

        /// <summary>Shows the seconds of the time as well.</summary>
        public static readonly DependencyProperty DisplayAllDatePropertiesProperty = DependencyProperty.Register(
            nameof(DisplayAllDateProperties), typeof(bool), typeof(DateTimePicker), new PropertyMetadata(false, OnDisplayChanged));

        public static readonly RoutedEvent SelectedDateTimeChangedEvent = EventManager.RegisterRoutedEvent(
            nameof(SelectedDateTimeChanged), RoutingStrategy.Bubble, typeof(RoutedPropertyChangedEventHandler<DateTime?>), typeof(DateTimePicker));

        private DatePicker _DatePicker;
        private TextBox _TimeBox;
        private bool _Updating;

        static DateTimePicker()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(DateTimePicker), new FrameworkPropertyMetadata(typeof(DateTimePicker)));
        }

        public DateTime? SelectedDateTime
        {
            get => (DateTime?)GetValue(SelectedDateTimeProperty);
            set => SetValue(SelectedDateTimeProperty, value);
        }

        public CultureInfo Culture
        {
            get => (CultureInfo)GetValue(CultureProperty);
            set => SetValue(CultureProperty, value);
        }

        public bool DisplayAllDateProperties
        {
            get => (bool)GetValue(DisplayAllDatePropertiesProperty);
            set => SetValue(DisplayAllDatePropertiesProperty, value);
        }

        public event RoutedPropertyChangedEventHandler<DateTime?> SelectedDateTimeChanged
        {
            add => AddHandler(SelectedDateTimeChangedEvent, value);
            remove => RemoveHandler(SelectedDateTimeChangedEvent, value);
        }

        private CultureInfo ActualCulture => Culture ?? CultureInfo.CurrentCulture;

        private string TimeFormat => DisplayAllDateProperties ? ActualCulture.DateTimeFormat.LongTimePattern : ActualCulture.DateTimeFormat.ShortTimePattern;

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The date comes from a DatePicker part and the time from free text in a TextBox part,
            // read on LostFocus; the MahApps control instead picks the date on a calendar and the
            // time with hour, minute and second pickers in a popup.
            _DatePicker = GetTemplateChild("PART_DatePicker") as DatePicker;
            _TimeBox = GetTemplateChild("PART_TimeBox") as TextBox;
            if (_DatePicker is not null) _DatePicker.SelectedDateChanged += (_, _) => ReadParts();
            if (_TimeBox is not null) _TimeBox.LostFocus += (_, _) => ReadParts();
            ShowValue();
        }

        /// <summary>The day from the date picker plus the time of day from the text box; a blank time is midnight.</summary>
        private void ReadParts()
        {
            if (_Updating || _DatePicker is null) return;
            var day = _DatePicker.SelectedDate;
            if (day is null)
            {
                SelectedDateTime = null;
                return;
            }
            var time = TimeSpan.Zero;
            var timeText = _TimeBox?.Text;
            if (!string.IsNullOrWhiteSpace(timeText) && DateTime.TryParse(timeText, ActualCulture, DateTimeStyles.NoCurrentDateDefault, out var parsed))
            {
                time = parsed.TimeOfDay;
            }
            SelectedDateTime = day.Value.Date + time;
            ShowValue();
        }

        private void ShowValue()
        {
            _Updating = true;
            try
            {
                var value = SelectedDateTime;
                if (_DatePicker is not null) _DatePicker.SelectedDate = value?.Date;
                if (_TimeBox is not null) _TimeBox.Text = value?.ToString(TimeFormat, ActualCulture) ?? "";
            }
            finally
            {
                _Updating = false;
            }
        }

        private static void OnSelectedDateTimeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var picker = (DateTimePicker)d;
            picker.ShowValue();
            picker.RaiseEvent(new RoutedPropertyChangedEventArgs<DateTime?>((DateTime?)e.OldValue, (DateTime?)e.NewValue, SelectedDateTimeChangedEvent));
        }

        private static void OnDisplayChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) => ((DateTimePicker)d).ShowValue();
    }
}
