/*
 * A WPF editor control built on AvalonEdit that exposes its document text as a two-way bindable
 * dependency property and adds zooming, code formatting and small editing aids. The first editor
 * loads a shared resource dictionary once under a semaphore, then loads the embedded XSHD
 * highlighting definitions, recolors them and registers them with the global HighlightingManager,
 * so SetEditorSyntaxHighlighting can look them up by name. Text moves both ways: each document
 * edit runs OnTextChanged, which writes Text. Each new Text value rewrites the document, restores
 * the caret, re-selects whole lines after whitespace-only edits of a multi-line selection and
 * closes attribute quotes in XML. The language evaluated at Loaded decides which formatter the
 * Ctrl+Shift+F binding and the template's format button use.
 */
using DiffMatchPatch;
using ICSharpCode.AvalonEdit;
using ICSharpCode.AvalonEdit.Document;
using ICSharpCode.AvalonEdit.Editing;
using ICSharpCode.AvalonEdit.Highlighting;
using ICSharpCode.AvalonEdit.Highlighting.Xshd;
using ICSharpCode.AvalonEdit.Rendering;
using ICSharpCode.AvalonEdit.Search;
using MahApps.Metro.Controls;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.Business;
using PelroVan.WPF.Components.AvalonEditorHelpers;
using PelroVan.WPF.Helper;
using PelroVan.WPF.Static;
using SiMon_Common.Models;
using SiMon_Classes;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Xml;

using ControlzEx.Theming;

namespace PelroVan.WPF.Controls
{
    using DiffMatchPatch;

    using ICSharpCode.AvalonEdit;
    using ICSharpCode.AvalonEdit.Document;
    using ICSharpCode.AvalonEdit.Editing;
    using ICSharpCode.AvalonEdit.Rendering;
    using ICSharpCode.AvalonEdit.Search;

    using MahApps.Metro.Controls;

    using PelroVan.WPF.Business;
    using PelroVan.WPF.Helper;

    using System.ComponentModel;
    using System.Diagnostics;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Media;

    /// <summary>
    /// Implements INotifyPropertyChanged alongside the dependency properties so template bindings
    /// to IsEditorMenuOpen and Text get change notifications through SetProperty and
    /// RaisePropertyChanged.
    /// </summary>
    public class BindableAvalonEditor: TextEditor, INotifyPropertyChanged
    {

        /// <summary>
        /// Lower bound for IncrementFontSize, DecrementFontSize and ChangeFontSize. Decrementing
        /// from 6.5 gives 5.5, which is clamped to 6.
        /// </summary>
        public static readonly double MinimumFontSize = 6d;

        /// <summary>
        /// Upper bound for the same font-size methods. Incrementing from 127.5 gives 128.5, which
        /// is clamped to 128.
        /// </summary>
        public static readonly double MaximumFontSize = 128d;

        /// <summary>
        /// Only ResetFontSize uses this value.
        /// </summary>
        private const double _DefaultFontSize = 14d;

        /// <summary>
        /// Unset turns formatting off. FormatText and FormatTextButton_Click both return early for
        /// it.
        /// </summary>
        public enum CodeLanguage
        {
            Unset,
            CSharp,
            VisualBasic,
            XML,
        }

        /// <summary>
        /// Written only by EvaluateCodeLanguage, which runs once at the first Loaded. Later changes
        /// to SyntaxHighlighting do not update it.
        /// </summary>
        private CodeLanguage _CodeLanguage;

        /// <summary>
        /// Static, so every editor instance shares one load of the resources and highlighting
        /// definitions.
        /// </summary>
        private static bool _ResourcesHaveBeenFetched;

        /// <summary>
        /// Cached dictionary. GetResources returns it only once the flag above is also true.
        /// </summary>
        private static ResourceDictionary _Resources;

        /// <summary>
        /// Count of one, so only one thread at a time can run the first-time load in
        /// InitialiseResources.
        /// </summary>
        private static readonly SemaphoreSlim _Semaphore = new SemaphoreSlim(1, 1);

        private bool _IsEditorMenuOpen;

        /// <summary>
        /// BindsTwoWayByDefault lets a plain binding on Text push editor changes back to the
        /// source. The callback copies each new value into the AvalonEdit document.
        /// </summary>
        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register(
                "Text",
                typeof(string),
                typeof(BindableAvalonEditor),
                new FrameworkPropertyMetadata
                {
                    DefaultValue = null,
                    BindsTwoWayByDefault = true,
                    PropertyChangedCallback = OnDependencyPropertyChanged
                });

        /// <summary>
        /// Double-checked loading. The first check skips the semaphore once loading is done. The
        /// second check, made after Wait, stops a thread that was blocked from loading again. The
        /// early return inside try still releases the semaphore in finally.
        /// </summary>
        public static void InitialiseResources()
        {
            if (_ResourcesHaveBeenFetched) return;

            try
            {
                _Semaphore.Wait();

                if (_ResourcesHaveBeenFetched) return;

                // The flag is still false here, so GetResources always builds a new dictionary on
                // this path.
                var resources = GetResources();

                UpdateResources(resources);

                // The dictionary is stored before the flag is set, so GetResources never sees the
                // flag without a dictionary from this path.
                _Resources = resources;
                _ResourcesHaveBeenFetched = true;
            }
            finally
            {
                _Semaphore.Release();
            }
        }

        /// <summary>
        /// Loads four fresh definitions from the embedded XSHD resources and lets
        /// SyntaxHighlightingEnhancer recolor each one from the given dictionary. It then registers
        /// each under a fixed name and file extension, and those names are what
        /// SetEditorSyntaxHighlighting asks the manager for.
        /// </summary>
        public static void UpdateResources(ResourceDictionary resources)
        {
            var syntaxHighlightingPathVB = "PelroVan.WPF.Assets.syntax_highlighting.SiMon-VB.xshd";
            var syntaxHighlightingPathCSharp = "PelroVan.WPF.Assets.syntax_highlighting.SiMon-CSharp.xshd";
            var syntaxHighlightingPathXAML = "PelroVan.WPF.Assets.syntax_highlighting.SiMon-XAML.xshd";
            var syntaxHighlightingPathJSON = "PelroVan.WPF.Assets.syntax_highlighting.SiMon-JSON.xshd";

            var highlightingDefinitionVB = EvaluateHighlightingResource(syntaxHighlightingPathVB);
            SyntaxHighlightingEnhancer.UpdateVBHighlight(highlightingDefinitionVB, resources);

            var highlightingDefinitionCSharp = EvaluateHighlightingResource(syntaxHighlightingPathCSharp);
            SyntaxHighlightingEnhancer.UpdateCSharpHighlight(highlightingDefinitionCSharp, resources);

            var highlightingDefinitionXAML = EvaluateHighlightingResource(syntaxHighlightingPathXAML);
            SyntaxHighlightingEnhancer.UpdateXAMLHighlight(highlightingDefinitionXAML, resources);

            var highlightingDefinitionJSON = EvaluateHighlightingResource(syntaxHighlightingPathJSON);
            SyntaxHighlightingEnhancer.UpdateJSONHighlight(highlightingDefinitionJSON, resources);

            HighlightingManager.Instance.RegisterHighlighting("SiMonVB", [".SiMonVB"], highlightingDefinitionVB);
            HighlightingManager.Instance.RegisterHighlighting("SiMonCSharp", [".SiMonCSharp"], highlightingDefinitionCSharp);
            HighlightingManager.Instance.RegisterHighlighting("SiMonXAML", [".SiMonXAML"], highlightingDefinitionXAML);
            HighlightingManager.Instance.RegisterHighlighting("SiMonJSON", [".SiMonJSON"], highlightingDefinitionJSON);
        }

        /// <summary>
        /// Same sequence as the dictionary overload, except that SyntaxHighlightingEnhancer takes
        /// its colors from the ThemeManager.
        /// </summary>
        public static void UpdateResources(ThemeManager themeManager)
        {
            var syntaxHighlightingPathVB = "PelroVan.WPF.Assets.syntax_highlighting.SiMon-VB.xshd";
            var syntaxHighlightingPathCSharp = "PelroVan.WPF.Assets.syntax_highlighting.SiMon-CSharp.xshd";
            var syntaxHighlightingPathXAML = "PelroVan.WPF.Assets.syntax_highlighting.SiMon-XAML.xshd";
            var syntaxHighlightingPathJSON = "PelroVan.WPF.Assets.syntax_highlighting.SiMon-JSON.xshd";

            var highlightingDefinitionVB = EvaluateHighlightingResource(syntaxHighlightingPathVB);
            SyntaxHighlightingEnhancer.UpdateVBHighlight(highlightingDefinitionVB, themeManager);

            var highlightingDefinitionCSharp = EvaluateHighlightingResource(syntaxHighlightingPathCSharp);
            SyntaxHighlightingEnhancer.UpdateCSharpHighlight(highlightingDefinitionCSharp, themeManager);

            var highlightingDefinitionXAML = EvaluateHighlightingResource(syntaxHighlightingPathXAML);
            SyntaxHighlightingEnhancer.UpdateXAMLHighlight(highlightingDefinitionXAML, themeManager);

            var highlightingDefinitionJSON = EvaluateHighlightingResource(syntaxHighlightingPathJSON);
            SyntaxHighlightingEnhancer.UpdateJSONHighlight(highlightingDefinitionJSON, themeManager);

            HighlightingManager.Instance.RegisterHighlighting("SiMonVB", [".SiMonVB"], highlightingDefinitionVB);
            HighlightingManager.Instance.RegisterHighlighting("SiMonCSharp", [".SiMonCSharp"], highlightingDefinitionCSharp);
            HighlightingManager.Instance.RegisterHighlighting("SiMonXAML", [".SiMonXAML"], highlightingDefinitionXAML);
            HighlightingManager.Instance.RegisterHighlighting("SiMonJSON", [".SiMonJSON"], highlightingDefinitionJSON);
        }

        /// <summary>
        /// After loading, returns the cached dictionary. Otherwise it builds a new one from the
        /// component pack URI and traces how many milliseconds that took.
        /// </summary>
        private static ResourceDictionary GetResources()
        {
            if (_ResourcesHaveBeenFetched && _Resources is not null) return _Resources;

            var timer = new Stopwatch();
            timer.Start();

            var resources = new ResourceDictionary
            {
                Source = new Uri("PelroVan.WPF;component/CommonResources.xaml", UriKind.RelativeOrAbsolute),
            };

            timer.Stop();
            Trace.TraceInformation($"[{nameof(BindableAvalonEditor)}] Building resource dictionary took: {timer.ElapsedMilliseconds}ms");

            return resources;
        }

        /// <summary>
        /// Throws ArgumentException when no manifest resource has that name. The stream and reader
        /// are disposed once HighlightingLoader has read the definition.
        /// </summary>
        private static IHighlightingDefinition EvaluateHighlightingResource(string resourcePath)
        {
            using var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourcePath)
                ?? throw new ArgumentException("Could not find embedded resource for path " + resourcePath);

            using var reader = new XmlTextReader(stream);
            return HighlightingLoader.Load(reader, HighlightingManager.Instance);
        }

        /// <summary>
        /// Set by PreviewKeyDown before the edit reaches the document, and read by the Text
        /// callback so that deleting text never triggers quote completion.
        /// </summary>
        private bool _LastKeyPressWasDeletionKey = false;

        public BindableAvalonEditor()
        {
            // Registers the highlighting definitions on the first editor, so that
            // SetEditorSyntaxHighlighting finds them without a call to Initialiser.Initialise.
            InitialiseResources();
            // Adds AvalonEdit's search panel to this editor's text area.
            SearchPanel.Install(this.TextArea);

            // Preview events on the control tunnel before the inner text area sees the input. This
            // lets Ctrl+wheel zoom mark the event handled before scrolling, and lets the deletion
            // flag be set before the text changes.
            this.PreviewMouseWheel += this.BindableAvalonEditor_PreviewMouseWheel;
            this.PreviewKeyDown += this.BindableAvalonEditor_PreviewKeyDown;

            // Language evaluation waits for Loaded, by which time properties such as
            // SyntaxHighlighting set from markup have been applied.
            this.Loaded += this.BindableAvalonEditor_Loaded;

            this.SetEditorOptions();
            this.RegisterHotkeys();

            // Runs after InitialiseResources, so GetResources hands back the cached dictionary
            // instead of building a new one.
            this.OverwriteGlobalColorSettings();
        }

        private void BindableAvalonEditor_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // remember whether the last key press deleted text (back space or delete)
            if (e.Key is Key.Back or Key.Delete)
            {
                _LastKeyPressWasDeletionKey = true;
            }
            else
            {
                _LastKeyPressWasDeletionKey = false;
            }
        }

        private void BindableAvalonEditor_Loaded(object sender, RoutedEventArgs e)
        {
            // Unsubscribes at once, so the language is evaluated only on the first Loaded even
            // when the control is unloaded and loaded again.
            this.Loaded -= this.BindableAvalonEditor_Loaded;
            this.EvaluateCodeLanguage();
        }

        private void SetEditorOptions()
        {
            // Keeps any existing options object and creates a default one only when none is set.
            var options = this.Options;
            if (options is null)
            {
                options = new TextEditorOptions();
            }

            this.Options = options;
        }

        /// <summary>
        /// Binds Ctrl+Shift+F to a FormatAllTextCommand instance created at construction. Because
        /// the property builds a new command on each read, this binding keeps its own instance.
        /// </summary>
        private void RegisterHotkeys()
        {
            var formatModifiers = ModifierKeys.Control | ModifierKeys.Shift;
            var formatKeyGesture = new KeyGesture(Key.F, formatModifiers);
            var formatInputBinding = new InputBinding(FormatAllTextCommand, formatKeyGesture);
            this.InputBindings.Add(formatInputBinding);
        }

        private void OverwriteGlobalColorSettings()
        {
            // Requires the dictionary to hold a Color under this key. A missing key or another
            // type makes the cast throw inside the constructor.
            var resources = GetResources();

            // we force the link highlights to be the same color as the foreground, because the default accent color is often a bit to vibrant
            var foregroundColor = (Color)resources["MahApps.Colors.IdealForeground"];
            var foregroundBrush = new SolidColorBrush(foregroundColor);

            TextArea.TextView.LinkTextBackgroundBrush = Brushes.Transparent;
            TextArea.TextView.LinkTextForegroundBrush = foregroundBrush;
        }

        /// <summary>
        /// Maps a short alias to the name of a registered definition. For example, "c#" selects the
        /// C# definition registered by UpdateResources. A null identifier, an alias outside these
        /// lists, or a name the manager does not know leaves the current highlighting unchanged.
        /// </summary>
        public void SetEditorSyntaxHighlighting(string identifier)
        {
            if (identifier is null) return;

            var manager = HighlightingManager.Instance;

            string highlightingName = identifier switch
            {
                var i when i.EqualsOneOf(
                    "xml",
                    "xaml",
                    "simonxaml") => "SiMonXAML",
                var i when i.EqualsOneOf(
                    "vb",
                    "simonvb",
                    "visualbasic") => "SiMonVB",
                var i when i.EqualsOneOf(
                    "csharp",
                    "simoncsharp",
                    "c#") => "SiMonCSharp",
                _ => "",
            };

            if (string.IsNullOrWhiteSpace(highlightingName)) return;

            var definition = manager.GetDefinition(highlightingName);
            if (definition is null) return;

            this.SyntaxHighlighting = definition;
        }

        /// <summary>
        /// Applies the same alias lists to the name of the current definition. An empty name, used
        /// when no highlighting is set, or any name outside the lists gives Unset, which disables
        /// formatting.
        /// </summary>
        private void EvaluateCodeLanguage()
        {
            var identifier = this.SyntaxHighlighting?.Name ?? "";

            Trace.TraceInformation("Setting code language for avalon editor, using identifier \"" + identifier + "\"");

            var codeLanguage = identifier switch
            {
                var i when i.EqualsOneOf(
                    "xml",
                    "xaml",
                    "simonxaml") => CodeLanguage.XML,
                var i when i.EqualsOneOf(
                    "vb",
                    "simonvb",
                    "visualbasic") => CodeLanguage.VisualBasic,
                var i when i.EqualsOneOf(
                    "csharp",
                    "simoncsharp",
                    "c#") => CodeLanguage.CSharp,
                _ => CodeLanguage.Unset,
            };

            this._CodeLanguage = codeLanguage;
            Trace.TraceInformation($"Identifier evaluated to: {this._CodeLanguage}");
        }

        /// <summary>
        /// Both template parts are optional, and a missing part is skipped. Handlers are attached
        /// each time a template is applied.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            var template = this.Template;

            if (template is null) return;

            var numericUpDown = template.FindName("PART_FontSizeUpDown", this) as NumericUpDown;
            if (numericUpDown is not null)
            {
                numericUpDown.ValueIncremented += this.UpDownControl_ValueIncremented;
                numericUpDown.ValueDecremented += this.UpDownControl_ValueDecremented;
            }

            var formatTextButton = template.FindName("PART_FormatTextButton", this) as Button;
            if (formatTextButton is not null)
            {
                formatTextButton.Click += this.FormatTextButton_Click;
            }
        }

        private void UpDownControl_ValueDecremented(object sender, NumericUpDownChangedRoutedEventArgs args)
        {
            this.DecrementFontSize();
        }

        private void UpDownControl_ValueIncremented(object sender, NumericUpDownChangedRoutedEventArgs args)
        {
            this.IncrementFontSize();
        }

        /// <summary>
        /// Async void because it is an event handler. An Unset language returns before any
        /// formatting work starts.
        /// </summary>
        private async void FormatTextButton_Click(object sender, RoutedEventArgs e)
        {
            if (this._CodeLanguage == CodeLanguage.Unset) return;

            await this.FormatAllText();
        }

        /// <summary>
        /// Acts only while either Ctrl key is down. Only the sign of the delta is used, so each
        /// wheel event changes the size by exactly one point, whatever its magnitude. Setting
        /// Handled stops the same event from scrolling the view.
        /// </summary>
        private void BindableAvalonEditor_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (!(Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))) return;

            int delta = Math.Sign(e.Delta);
            if (delta == 0)
                return;

            if (delta > 0)
            {
                this.IncrementFontSize();
            }
            else
            {
                this.DecrementFontSize();
            }

            e.Handled = true;
        }

        /// <summary>
        /// Forwarded as a PreviewMouseWheel handler while BubbleUpScrollViewerScrollEvents is true.
        /// </summary>
        public event MouseWheelEventHandler EditorPreviewMouseWheel;

        /// <summary>
        /// Each read of these properties builds a new command whose CanExecute always returns true.
        /// </summary>
        public ICommand ToggleEditorMenuCommand => new RelayCommand(this.ToggleEditorMenu, () => true);

        public ICommand IncrementFontSizeCommand => new RelayCommand(this.IncrementFontSize, () => true);

        public ICommand DecrementFontSizeCommand => new RelayCommand(this.DecrementFontSize, () => true);

        public ICommand ToggleShowLineNumberCommand => new RelayCommand(this.ToggleShowLineNumber, () => true);

        public IAsyncRelayCommand FormatAllTextCommand => new AsyncRelayCommand(this.FormatAllText, () => true);

        private void ToggleShowLineNumber()
        {
            this.ShowLineNumbers = !this.ShowLineNumbers;
        }
        
        private void ToggleEditorMenu()
        {
            this.IsEditorMenuOpen = !this.IsEditorMenuOpen;
        }

        /// <summary>
        /// Change notification goes through SetProperty, so setting the same value raises nothing.
        /// </summary>
        public bool IsEditorMenuOpen
        {
            get => this._IsEditorMenuOpen;
            set => this.SetProperty(ref this._IsEditorMenuOpen, value);
        }

        /// <summary>
        /// Each call adds one more transformer to the text view. Highlights pile up until
        /// RemoveAllCustomLineHighlights runs, which the Text callback does on every text change.
        /// </summary>
        public void HighlightLine(int lineNumber, Brush foregroundBrush, Brush backgroundBrush)
        {
            var highlighter = new RelativeTextAreaHighlighter(backgroundBrush, foregroundBrush);
            highlighter.TextAreas.Add(new FullLineIdentifier(lineNumber));

            TextArea.TextView.LineTransformers.Add(highlighter);
        }

        private void ApplyCurrentHighlights()
        {

        }

        public void RemoveAllCustomLineHighlights()
        {
            // The highlighters are copied into a list before removal because removing items while
            // enumerating the lazy OfType queries over the same collection would invalidate that
            // enumeration.
            var textTransformers = TextArea.TextView.LineTransformers;

            var absoluteTextAreaHighlighters = textTransformers.OfType<AbsoluteTextAreaHighlighter>();
            var relativeTextAreaHighlighters = textTransformers.OfType<RelativeTextAreaHighlighter>();

            var highlighters = new List<DocumentColorizingTransformer>();
            highlighters.AddRange(absoluteTextAreaHighlighters);
            highlighters.AddRange(relativeTextAreaHighlighters);

            foreach (DocumentColorizingTransformer toBeRemoved in highlighters)
            {
                TextArea.TextView.LineTransformers.Remove(toBeRemoved);
            }
        }

        public void RemoveLineHighlight()
        {
            
        }

        public void ResetUndoStack()
        {
            // Clears both undo and redo history, so the user cannot step back past the current
            // text.
            this.TextArea.Document.UndoStack.ClearAll();
        }

        /// <summary>
        /// The setter raises PropertyChanged in addition to the dependency property notification.
        /// Bindings update through TextProperty either way.
        /// </summary>
        public string Text
        {
            get
            {
                return (string)GetValue(TextProperty);
            }
            set
            {
                SetValue(TextProperty, value);
                RaisePropertyChanged(nameof(Text));
            }
        }
        /// <summary>
        /// Called for every new Text value, including each value that OnTextChanged writes after a
        /// user edit. The caret, the deletion flag and the selection are captured before the
        /// document is rewritten, because replacing Document.Text replaces the whole content and
        /// its positions.
        /// </summary>
        protected static void OnDependencyPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            var editor = (BindableAvalonEditor)obj;

            if (editor.Document is null) return;

            // remove all custom highlights
            editor.RemoveAllCustomLineHighlights();

            bool lastKeyPressWasDeletionKey = editor._LastKeyPressWasDeletionKey;

            var oldCaret = editor.CaretOffset;

            var oldText = args.OldValue?.ToString() ?? "";
            var newText = args.NewValue?.ToString() ?? "";

            // save the current selection
            var selection = editor.TextArea.Selection;
            var wasMultiline = selection.IsMultiline;

            var start = selection.StartPosition;
            var end = selection.EndPosition;

            editor.Document.Text = newText;

            // Clamps the caret to the new text. A caret at 10 with a new text of 4 characters ends
            // up at 4.
            editor.CaretOffset = Math.Min(oldCaret, newText.Length);

            // Runs only when the text grew by exactly one character, as when a single key is
            // typed. A null old value makes the left side null, so the comparison is false.
            if (args.OldValue?.ToString()?.Length + 1 == args.NewValue?.ToString()?.Length)
            {
                CheckAutoCompletionCharacters(editor, oldCaret, lastKeyPressWasDeletionKey);
            }

            CheckMultiLineSelectionInsert(editor, wasMultiline, start, end, oldText, newText);
        }

        private static void CheckMultiLineSelectionInsert(BindableAvalonEditor editor, bool wasMultiline, TextViewPosition start, TextViewPosition end, string oldText, string newText)
        {
            if (!wasMultiline) return;

            var diffMatchPatch = new diff_match_patch();
            var textDiffs = diffMatchPatch.diff_main(oldText, newText);

            // Semantic cleanup merges small fragments into larger ones before the diff count and
            // the whitespace check are applied.
            diffMatchPatch.diff_cleanupSemantic(textDiffs);

            // only reselect if the text has been changed
            bool anyChangeToString = (textDiffs.Count > 1);
            if (!anyChangeToString) return;

            var nonEqualResults = textDiffs.Where(x => x.operation != Operation.EQUAL);

            // abort if any newly added char is not white space
            if (nonEqualResults.Any(x => !string.IsNullOrWhiteSpace(x.text))) return;

            int startLine = start.Line;
            int endLine = end.Line;

            int minimumLineNumber = Math.Min(startLine, endLine);
            int maximumLineNumber = Math.Max(startLine, endLine);

            var minimumDocumentLine = editor.Document.GetLineByNumber(minimumLineNumber);
            var maximumDocumentLine = editor.Document.GetLineByNumber(maximumLineNumber);

            var selectionStart = minimumDocumentLine.Offset;
            var selectionLength = maximumDocumentLine.EndOffset - selectionStart;

            editor.Select(selectionStart, selectionLength);
            return;
        }

        /// <summary>
        /// Exceptions from the check are swallowed, so they never leave the property-changed
        /// callback.
        /// </summary>
        private static void CheckAutoCompletionCharacters(BindableAvalonEditor editor, int currentCaret, bool lastKeyPressWasDeletionKey)
        {
            try
            {
                CheckXMLPropertyDefinition(editor, currentCaret, lastKeyPressWasDeletionKey);
                return;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Closes an XML attribute quote. After typing a quote directly after an equals sign, as in
        /// name=", a second quote is inserted at the caret and the caret is put back between the
        /// two quotes. Nothing is inserted when the next character is already a quote. Runs only
        /// when the highlighting name equals "XML" ignoring case.
        /// </summary>
        private static void CheckXMLPropertyDefinition(BindableAvalonEditor editor, int caret, bool lastKeyPressWasDeletionKey)
        {
            // check if the language of the current editor is XML
            var currentLanguageIdentifier = editor.SyntaxHighlighting?.Name ?? "";
            if (!string.Equals(currentLanguageIdentifier, "XML", StringComparison.OrdinalIgnoreCase)) return;

            // when deleting text, we do not want to add the quotes
            if (lastKeyPressWasDeletionKey) return;

            var length = editor.Document.TextLength;

            // The caret must lie within the document, and at least two characters must precede it
            // for the equals sign and quote checks.
            if (length < caret) return;

            int lastCharIndex = caret - 1;
            if (lastCharIndex < 0) return;

            int secondToLastCharIndex = lastCharIndex - 1;
            if (secondToLastCharIndex < 0) return;

            var lastChar = editor.Document.GetCharAt(lastCharIndex);

            // ignore the auto completion if the latest typed char was not a quotation
            if (lastChar != '\"') return;

            var secondToLastChar = editor.Document.GetCharAt(secondToLastCharIndex);

            // ignore the auto completion if the char before the quotation was not an equals sign
            if (secondToLastChar != '=') return;

            // When the caret is at the very end there is no following character to read, so the
            // insert goes ahead.
            if (caret != length)
            {
                var nextChar = editor.Document.GetCharAt(caret);

                // ignore the auto completion if the char after the previously typed quotation was already a quotation
                if (nextChar == '\"') return;
            }

            editor.Document.Insert(caret, "\"");
            // Moves the caret back to the offset before the inserted quote, so it sits between the
            // pair.
            editor.CaretOffset = caret;
        }
        protected override void OnTextChanged(EventArgs e)
        {
            if (Document != null)
            {
                // Pushes the whole document text into the Text property on every change. This
                // updates two-way bindings and runs the Text callback.
                Text = Document.Text;
            }
            base.OnTextChanged(e);
        }

        public bool BubbleUpScrollViewerScrollEvents
        {
            get => (bool)GetValue(BubbleUpScrollViewerScrollEventsProperty);
            set => SetValue(BubbleUpScrollViewerScrollEventsProperty, value);
        }

        /// <summary>
        /// Defaults to false. The change callback adds or removes the EditorPreviewMouseWheel
        /// forwarding.
        /// </summary>
        public static readonly DependencyProperty BubbleUpScrollViewerScrollEventsProperty =
            DependencyProperty.Register("BubbleUpScrollViewerScrollEvents", typeof(bool), typeof(BindableAvalonEditor), new PropertyMetadata(false, BubbleUpScrollViewerScrollEventsPropertyChanged));

        private static void BubbleUpScrollViewerScrollEventsPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is BindableAvalonEditor editor && e.NewValue is bool bubbleUp)
            {
                if (bubbleUp)
                {
                    // Uses the event's delegate value at this moment, so only handlers subscribed
                    // before the property becomes true are forwarded. Passing a null delegate adds
                    // nothing.
                    editor.PreviewMouseWheel += editor.EditorPreviewMouseWheel;
                }
                else
                {
                    editor.PreviewMouseWheel -= editor.EditorPreviewMouseWheel;
                }
            }
        }

        /// <summary>
        /// Writes the result back through the Text setter, so the document, the binding and
        /// PropertyChanged all update. When formatting yields nothing usable, the same text is
        /// written back.
        /// </summary>
        private async Task FormatAllText()
        {
            var code = this.Text;
            var formattedText = await this.FormatText(code);

            this.Text = formattedText;
        }

        /// <summary>
        /// Returns the input unchanged when the language is Unset, the code is blank, or the
        /// formatter returns null or whitespace. C# and VB formatting are awaited, XML formatting
        /// runs synchronously, and no other language has a formatter.
        /// </summary>
        private async Task<string> FormatText(string code)
        {
            if (_CodeLanguage == CodeLanguage.Unset) return code;

            if (string.IsNullOrWhiteSpace(code)) return code;

            string? formattedCode = null;
            switch (_CodeLanguage)
            {
                case CodeLanguage.CSharp:
                    formattedCode = await CodeFormatHelper.FormatCSharpAsync(code);
                    break;
                case CodeLanguage.VisualBasic:
                    formattedCode = await CodeFormatHelper.FormatVBNetAsync(code);
                    break;
                case CodeLanguage.XML:
                    formattedCode = CodeFormatHelper.FormatXML(code);
                    break;
                default:
                    break;
            };

            if (string.IsNullOrWhiteSpace(formattedCode)) return code;

            return formattedCode;
        }
        /// <summary>
        /// Adds one point and clamps at MaximumFontSize.
        /// </summary>
        private void IncrementFontSize()
        {
            var newFontSize = this.FontSize + 1d;

            if (MaximumFontSize < newFontSize)
                newFontSize = MaximumFontSize;

            this.FontSize = newFontSize;
        }
        /// <summary>
        /// Subtracts one point and clamps at MinimumFontSize.
        /// </summary>
        private void DecrementFontSize()
        {
            var newFontSize = this.FontSize - 1d;

            if (newFontSize < MinimumFontSize)
                newFontSize = MinimumFontSize;

            this.FontSize = newFontSize;
        }
        /// <summary>
        /// Ignores values outside the allowed range instead of clamping them. A value of 200 leaves
        /// the font size unchanged.
        /// </summary>
        private void ChangeFontSize(double newValue)
        {
            if (MinimumFontSize <= newValue && newValue <= MaximumFontSize)
            {
                this.FontSize = newValue;
                return;
            }
        }
        private void ResetFontSize()
        {
            // Restores the 14-point default.
            this.FontSize = _DefaultFontSize;
        }

        #region INotifyPropertyChanged

        /// <summary>
        /// Compares with object.Equals and notifies only when the value actually changes. Any
        /// exception, including one from a PropertyChanged handler, is written to debug output
        /// instead of being rethrown.
        /// </summary>
        protected void SetProperty<T>(ref T property, T value, [CallerMemberName] string propertyName = "")
        {
            try
            {
                if (Equals(property, value))
                    return;

                property = value;
                RaisePropertyChanged(propertyName);
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex);
            }
        }

        /// <summary>
        /// Public, so the Text setter and outside callers can raise notifications for any property
        /// name.
        /// </summary>
        public void RaisePropertyChanged(string property)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(property));
        }

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion INotifyPropertyChanged
    }

}
