/*
 * Pairs a header with an inner TextBox part and exposes the text, header, read-only, multi-line
 * and line-count settings as dependency properties. Only the AcceptsReturn and LineNumber
 * callbacks act on the inner TextBox directly. Accepting returns moves its content to the top. A
 * line count below 1 is reset to 1, and any other value that gets set turns on wrapping.
 */
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaction logic for HeaderedTextBox.xaml
    /// </summary>
    public partial class HeaderedTextBox : UserControl
    {
        public HeaderedTextBox()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Returns the inner TextBox part itself, so callers can reach members the control does not
        /// forward, such as focus or selection.
        /// </summary>
        public TextBox TextBox
        {
            get { return PART_TextBox; }
        }

        #region DependancyProperties

        /// <summary>
        /// Defaults to an empty string instead of null, as Header does, so readers get a string
        /// before anything is set.
        /// </summary>
        public static readonly DependencyProperty TextProperty =
           DependencyProperty.Register(
           nameof(Text), typeof(string), typeof(HeaderedTextBox),
           new PropertyMetadata(defaultValue: "", TextPropertyChanged));

        public string Text
        {
            get => (string)GetValue(TextProperty);
            set => SetValue(TextProperty, value);
        }
        static void TextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            HeaderedTextBox uc = d as HeaderedTextBox;

            if (d is HeaderedTextBox && e.NewValue is string Text)
            {

            }
        }

        public static readonly DependencyProperty IsReadOnlyProperty =
           DependencyProperty.Register(
           nameof(IsReadOnly), typeof(bool), typeof(HeaderedTextBox),
           new PropertyMetadata(defaultValue: false, IsReadOnlyPropertyChanged));

        public bool IsReadOnly
        {
            get => (bool)GetValue(IsReadOnlyProperty);
            set => SetValue(IsReadOnlyProperty, value);
        }
        static void IsReadOnlyPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            HeaderedTextBox uc = d as HeaderedTextBox;

            if (d is HeaderedTextBox && e.NewValue is bool IsReadOnly)
            {

            }
        }

        public static readonly DependencyProperty AcceptsReturnProperty =
           DependencyProperty.Register(
           nameof(AcceptsReturn), typeof(bool), typeof(HeaderedTextBox),
           new PropertyMetadata(defaultValue: false, AcceptsReturnPropertyChanged));

        public bool AcceptsReturn
        {
            get => (bool)GetValue(AcceptsReturnProperty);
            set => SetValue(AcceptsReturnProperty, value);
        }
        static void AcceptsReturnPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            HeaderedTextBox uc = d as HeaderedTextBox;

            // The type check also ensures uc is not null before its PART_TextBox is used.
            if (d is HeaderedTextBox && e.NewValue is bool _AcceptsReturn)
            {
                // Only true is acted on, moving content to the top so multi-line text starts
                // there; a later false keeps whatever alignment is current.
                if (_AcceptsReturn)
                {
                    uc.PART_TextBox.VerticalContentAlignment = VerticalAlignment.Top;
                }
            }
        }

        public static readonly DependencyProperty HeaderProperty =
           DependencyProperty.Register(
           nameof(Header), typeof(string), typeof(HeaderedTextBox),
           new PropertyMetadata(defaultValue: "", HeaderPropertyChanged));
        
        public string Header
        {
            get => (string)GetValue(HeaderProperty);
            set => SetValue(HeaderProperty, value);
        }
        static void HeaderPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            HeaderedTextBox uc = d as HeaderedTextBox;

            if (d is HeaderedTextBox && e.NewValue is string _Header)
            {

            }
        }

        /// <summary>
        /// Starts at 1; the callback runs only when the value changes, so the default alone does
        /// not turn on wrapping.
        /// </summary>
        public static readonly DependencyProperty LineNumberProperty =
           DependencyProperty.Register(
           nameof(LineNumber), typeof(int), typeof(HeaderedTextBox),
           new PropertyMetadata(defaultValue: 1, LineNumberPropertyChanged));

        public int LineNumber
        {
            get => (int)GetValue(LineNumberProperty);
            set => SetValue(LineNumberProperty, value);
        }
        static void LineNumberPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            HeaderedTextBox uc = d as HeaderedTextBox;

            if (d is HeaderedTextBox && e.NewValue is int _LineNumber)
            {
                // Example: setting 0 makes the callback set 1, which runs the callback again with
                // 1 and takes the else branch, so wrapping ends up on; nothing here turns wrapping
                // off again.
                if(_LineNumber< 1)
                    uc.LineNumber = 1;
                else
                    uc.PART_TextBox.TextWrapping = TextWrapping.Wrap;
            }
        }
        #endregion
    }
}
