// Stand-in for AvalonEdit's TextEditor (ICSharpCode.AvalonEdit): a control showing a TextArea that edits a
// TextDocument, with the caret, selection, scrolling, read-only, line-number and highlighting settings the callers use.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using ICSharpCode.AvalonEdit.Document;
using ICSharpCode.AvalonEdit.Editing;
using ICSharpCode.AvalonEdit.Highlighting;

[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]

namespace ICSharpCode.AvalonEdit
{
    public class TextEditorOptions
    {
    }

    /// <summary>A place in the text as line and column, both counted from 1.</summary>
    public struct TextViewPosition
    {
        public TextViewPosition(int line, int column)
        {
            Line = line;
            Column = column;
        }

        public int Line { get; set; }

        public int Column { get; set; }
    }

    public class TextEditor : Control
    {
        public static readonly DependencyProperty DocumentProperty = DependencyProperty.Register(
            nameof(Document), typeof(TextDocument), typeof(TextEditor), new PropertyMetadata(null, OnDocumentChanged));

        public static readonly DependencyProperty OptionsProperty = DependencyProperty.Register(
            nameof(Options), typeof(TextEditorOptions), typeof(TextEditor), new PropertyMetadata(null));

        public static readonly DependencyProperty SyntaxHighlightingProperty = DependencyProperty.Register(
            nameof(SyntaxHighlighting), typeof(IHighlightingDefinition), typeof(TextEditor), new PropertyMetadata(null));

        public static readonly DependencyProperty ShowLineNumbersProperty = DependencyProperty.Register(
            nameof(ShowLineNumbers), typeof(bool), typeof(TextEditor), new PropertyMetadata(false, (d, e) => ((TextEditor)d).TextArea.ShowLineNumbers = (bool)e.NewValue));

        public static readonly DependencyProperty IsReadOnlyProperty = DependencyProperty.Register(
            nameof(IsReadOnly), typeof(bool), typeof(TextEditor), new PropertyMetadata(false, (d, e) => ((TextEditor)d).TextArea.Box.IsReadOnly = (bool)e.NewValue));

        static TextEditor()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(TextEditor), new FrameworkPropertyMetadata(typeof(TextEditor)));
            FontFamilyProperty.OverrideMetadata(typeof(TextEditor), new FrameworkPropertyMetadata(new FontFamily("Consolas")));
        }

        public TextEditor()
        {
            TextArea = new TextArea();
            Options = new TextEditorOptions();
            Document = new TextDocument();
        }

        public event EventHandler TextChanged;

        public TextArea TextArea { get; }

        public TextDocument Document
        {
            get => (TextDocument)GetValue(DocumentProperty);
            set => SetValue(DocumentProperty, value);
        }

        public TextEditorOptions Options
        {
            get => (TextEditorOptions)GetValue(OptionsProperty);
            set => SetValue(OptionsProperty, value);
        }

        /// <summary>The highlighting definition of the text's language (its named colours; the text itself is drawn plain).</summary>
        public IHighlightingDefinition SyntaxHighlighting
        {
            get => (IHighlightingDefinition)GetValue(SyntaxHighlightingProperty);
            set => SetValue(SyntaxHighlightingProperty, value);
        }

        public bool ShowLineNumbers
        {
            get => (bool)GetValue(ShowLineNumbersProperty);
            set => SetValue(ShowLineNumbersProperty, value);
        }

        public bool IsReadOnly
        {
            get => (bool)GetValue(IsReadOnlyProperty);
            set => SetValue(IsReadOnlyProperty, value);
        }

        public string Text
        {
            get => Document?.Text ?? "";
            set
            {
                if (Document is null) Document = new TextDocument();
                Document.Text = value;
            }
        }

        public int CaretOffset
        {
            get => TextArea.Box.CaretIndex;
            set => TextArea.Box.CaretIndex = value;
        }

        public int LineCount => Document?.LineCount ?? 0;

        public void Select(int start, int length) => TextArea.Box.Select(start, length);

        /// <summary>Scrolls so that the line (counted from 1) is visible.</summary>
        public void ScrollToLine(int line) => TextArea.Box.ScrollToLine(Math.Max(0, Math.Min(line, LineCount) - 1));

        public void ScrollToVerticalOffset(double offset) => TextArea.Box.ScrollToVerticalOffset(offset);

        public double VerticalOffset => TextArea.Box.VerticalOffset;

        protected virtual void OnTextChanged(EventArgs e) => TextChanged?.Invoke(this, e);

        private void OnDocumentTextChanged(object sender, EventArgs e) => OnTextChanged(e);

        private static void OnDocumentChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var editor = (TextEditor)d;
            if (e.OldValue is TextDocument oldDocument) oldDocument.TextChanged -= editor.OnDocumentTextChanged;
            editor.TextArea.Document = (TextDocument)e.NewValue;
            if (e.NewValue is TextDocument newDocument) newDocument.TextChanged += editor.OnDocumentTextChanged;
            editor.OnTextChanged(EventArgs.Empty);
        }
    }
}
