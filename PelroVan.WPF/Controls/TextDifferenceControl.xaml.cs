/*
 * Compares a "before" and an "after" text and shows both in two editors, marking deleted spans in
 * the left one, inserted spans in the right one, and listing each marked span sorted by line
 * number. When the control loads, it sets syntax highlighting and runs the analysis. The analysis
 * first normalises newlines. It then computes the diff on a background thread and, back on the UI
 * thread, writes the normalised texts back into the properties. Diff chunks become character
 * offsets, then per-line ranges, which feed both the editor line transformers and the difference
 * list. Selecting a list item scrolls both editors, and mouse-wheel scrolling can optionally be
 * mirrored between them.
 */
using CommunityToolkit.Mvvm.Input;
using ICSharpCode.AvalonEdit.Rendering;
using SiMon_Classes;
using SiMon_Common.Models;
using PelroVan.WPF.Components.AvalonEditorHelpers;
using PelroVan.WPF.Helper;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

namespace PelroVan.WPF.Controls
{



    /// <summary>
    /// Interaction logic for TextDifferenceControl.xaml.
    /// </summary>
    public partial class TextDifferenceControl : UserControl, INotifyPropertyChanged
    {


        /// <summary>
        /// One static instance is shared by every control and is used only through
        /// NormaliseNewlineWhitespaces.
        /// </summary>
        private static readonly IWhitespaceNormaliseService _WhitespaceNormaliseService = new WhitespaceNormaliseService();
        #region Dependency property
        /// <summary>
        /// The change callback only raises PropertyChanged; it does not rerun the comparison, which
        /// runs on Loaded or through AnalyseTextsCommand.
        /// </summary>
        public static readonly DependencyProperty TextBeforeProperty = DependencyProperty.Register(nameof(TextBefore), typeof(string), typeof(TextDifferenceControl), new PropertyMetadata("", TextBeforePropertyChanged));
        public static readonly DependencyProperty TextAfterProperty = DependencyProperty.Register(nameof(TextAfter), typeof(string), typeof(TextDifferenceControl), new PropertyMetadata("", TextAfterPropertyChanged));
        /// <summary>
        /// This property has no change callback and is read only in Control_Loaded, so the editors
        /// pick up its value when the control loads.
        /// </summary>
        public static readonly DependencyProperty HighlightingIdentifierProperty = DependencyProperty.Register(nameof(HighlightingIdentifier), typeof(string), typeof(TextDifferenceControl), new PropertyMetadata(""));
        public static readonly DependencyProperty ExpanderHeaderTextProperty = DependencyProperty.Register(nameof(ExpanderHeaderText), typeof(string), typeof(TextDifferenceControl), new PropertyMetadata("", ExpanderHeaderTextPropertyChanged));

        public static readonly DependencyProperty InnerHeaderTextProperty = DependencyProperty.Register(nameof(InnerHeaderText), typeof(string), typeof(TextDifferenceControl), new PropertyMetadata("", InnerHeaderTextPropertyChanged));
        public static readonly DependencyProperty IsReadOnlyProperty = DependencyProperty.Register(nameof(IsReadOnly), typeof(bool), typeof(TextDifferenceControl), new PropertyMetadata(true, IsReadOnlyPropertyChanged));
        public static readonly DependencyProperty EditorMaxHeightProperty = DependencyProperty.Register(nameof(EditorMaxHeight), typeof(double), typeof(TextDifferenceControl), new PropertyMetadata(500.0, EditorMaxHeightPropertyChanged));
        public static readonly DependencyProperty IsExpandedProperty = DependencyProperty.Register(nameof(IsExpanded), typeof(bool), typeof(TextDifferenceControl), new PropertyMetadata(true, IsExpandedPropertyChanged));
        #endregion Dependency property

        #region Variables
        /// <summary>
        /// The constructor assigns a fresh collection again before creating the view over it.
        /// </summary>
        private ObservableCollection<TextDifferenceItem> _AllDifferences = [];

        /// <summary>
        /// Created in the constructor as the default view of AllDifferences, sorted ascending by
        /// Line.
        /// </summary>
        private ICollectionView _AllDifferencesView;
        private TextDifferenceItem _SelectedDifferenceItem;
        private string _AnalysedText;
        private string _CurrentBusyMessage;
        private bool _IsBusy;
        private bool _ShowDifferenceItems;
        private bool _ShowAnalysedText;
        private bool _MoveScrollBarsSimultaneously;
        #endregion
        #region Event

        /// <summary>
        /// Starting with an empty handler that can never be unsubscribed keeps the event non-null,
        /// so raising it needs no subscriber check.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = static (a, b) => { };
        #endregion

        #region Constructor
        /// <summary>
        /// Used by XAML; it sets up the sorted difference list like the other constructor.
        /// </summary>
        public TextDifferenceControl() : this(null, null)
        {
        }




        /// <summary>
        /// InitializeComponent must run first so the editors exist. The constructor then builds the
        /// sorted view. It only stores the texts and does not compare them; the parameterless
        /// constructor passes null for both, which leaves the empty-string defaults in place.
        /// </summary>
        public TextDifferenceControl(string textBefore = null, string textAfter = null)
        {
            InitializeComponent();

            _AllDifferences = [];
            AllDifferencesView = CollectionViewSource.GetDefaultView(AllDifferences);
            // Sorting by Line makes deletions and insertions interleave by line in the list, even
            // though ApplyDiffHighlighting adds all deletions before all insertions.
            AllDifferencesView.SortDescriptions.Add(new SortDescription(nameof(TextDifferenceItem.Line), ListSortDirection.Ascending));

            if (textBefore is not null)
            {
                TextBefore = textBefore;

            }

            if (textAfter is not null)
            {
                TextAfter = textAfter;

            }


        }

        #endregion


        #region Interaction logic
        private void Differences_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The handler reads the bound property rather than the event arguments, and does
            // nothing when no item is selected.
            if (SelectedDifferenceItem is not TextDifferenceItem item)
            {
                return;
            }

            // SelectedDifferenceItem is 1-based lineNumber
            int lineNumber = item.Line;
            int index;
            switch (item.Operation)
            {
                case DiffMatchPatch.Operation.DELETE:
                    LeftEditor.ScrollToLine(lineNumber);
                    int maxLineCountRight = RightEditor.LineCount;
                    index = Math.Min(lineNumber, maxLineCountRight); // correct for lines that don't have enough lines
                    RightEditor.ScrollToLine(index);
                    break;
                case DiffMatchPatch.Operation.INSERT:
                    RightEditor.ScrollToLine(lineNumber);
                    int maxLineCountLeft = LeftEditor.LineCount;
                    index = Math.Min(lineNumber, maxLineCountLeft); // correct for lines that don't have enough lines
                    LeftEditor.ScrollToLine(index);
                    break;
                // others not relevant

            }
        }

        /// <summary>
        /// The left editor scrolls itself; this only moves the right editor by the same wheel
        /// delta. A positive delta (wheel rolled away from the user) lowers the offset. For
        /// example, a Delta of 120 scrolls the other editor up by 120.
        /// </summary>
        private void LeftEditor_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (MoveScrollBarsSimultaneously)
            {
                RightEditor.ScrollToVerticalOffset(RightEditor.VerticalOffset - e.Delta);
            }
        }

        private void RightEditor_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (MoveScrollBarsSimultaneously)
            {
                LeftEditor.ScrollToVerticalOffset(LeftEditor.VerticalOffset - e.Delta);
            }
        }

        /// <summary>
        /// Re-raises the wheel input as a new MouseWheel event on the element named Control, with
        /// the same device, timestamp and delta, and with the editor as source. The original event
        /// is not marked handled, so it continues as well.
        /// </summary>
        private void Editor_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            MouseWheelEventArgs newEvent = new(e.MouseDevice, e.Timestamp, e.Delta)
            {
                RoutedEvent = UIElement.MouseWheelEvent,
                Source = sender
            };
            Control.RaiseEvent(newEvent);
        }


        /// <summary>
        /// Highlighting is set before the analysis. Because the method is async void, an exception
        /// thrown by the analysis surfaces on the dispatcher instead of being returned to a caller.
        /// </summary>
        private async void Control_Loaded(object sender, RoutedEventArgs e)
        {
            LeftEditor.SetEditorSyntaxHighlighting(HighlightingIdentifier);
            RightEditor.SetEditorSyntaxHighlighting(HighlightingIdentifier);
            await AnalyseTexts();
        }



        #endregion

        /// <summary>
        /// The getter builds a new AsyncRelayCommand on every read, so each binding keeps the
        /// instance it read.
        /// </summary>
        public IAsyncRelayCommand AnalyseTextsCommand => new AsyncRelayCommand(AnalyseTexts);
        /// <summary>
        /// Null is the only value that skips the comparison; empty strings are still compared. Both
        /// texts are read once up front, so the background work uses these values.
        /// </summary>
        public async Task AnalyseTexts()
        {
            string textBefore = TextBefore;
            string textAfter = TextAfter;
            if (textBefore == null || textAfter == null)
                return;

            await StartAnalysingTexts(textBefore, textAfter);
        }

        private async Task StartAnalysingTexts(string s1, string s2)
        {
            // IsBusy is reset in finally, so a failing diff never leaves the control busy, while
            // the exception itself still propagates to the caller.
            try
            {
                // Normalising newline whitespace characters could be very time consuming on really large files, but its normally fast so it wont cause any impact
                CurrentBusyMessage = "Comparing texts";
                IsBusy = true;

                System.Diagnostics.Debug.WriteLine("Normalising inputs by making sure newline characters are the same");
                // Compare the use of Environment.NewLine < \r\n < \n, normalise the newline characters to prevent WhiteSpace diffs for not matching types
                string normalisedS1 = NormaliseNewlineWhitespaces(s1);
                string normalisedS2 = NormaliseNewlineWhitespaces(s2);


                // ConfigureAwait(true) resumes on the UI thread, which is required because the
                // next steps set dependency properties and touch the editors.
                List<DiffMatchPatch.Diff> diffs = await AnalyseTextAsync(normalisedS1, normalisedS2)
                    .ConfigureAwait(true);

                // Writing the normalised texts back keeps the properties equal to the strings the
                // highlight offsets were computed from. With different newline characters the
                // offsets would drift from the displayed text.
                TextBefore = normalisedS1;
                TextAfter = normalisedS2;

                ApplyDiffHighlighting(normalisedS1, normalisedS2, diffs);

                // Kept as a plain listing of the raw diffs, one diff per line.
                AnalysedText = DiffsToString(diffs);



            }
            finally
            {
                IsBusy = false;
            }
            ;
        }

        /// <summary>
        /// Runs the CPU-bound diff on the thread pool so large texts do not freeze the UI.
        /// </summary>
        private static async Task<List<DiffMatchPatch.Diff>> AnalyseTextAsync(string s1, string s2)
        {
            return await Task.Run(() => AnalyseText(s1, s2))
                .ConfigureAwait(true);
        }

        private static List<DiffMatchPatch.Diff> AnalyseText(string s1, string s2)
        {
            System.Diagnostics.Debug.WriteLine("Starting diff analysis");
            System.Diagnostics.Stopwatch stopwatch = new();
            stopwatch.Start();

            DiffMatchPatch.diff_match_patch dmp = new();
            List<DiffMatchPatch.Diff> diffs = dmp.diff_main(s1, s2);
            // Semantic cleanup merges small, coincidental equalities into the surrounding edits,
            // so fewer and larger DELETE/INSERT chunks reach the highlighting. The elapsed time
            // goes to debug output only.
            dmp.diff_cleanupSemantic(diffs);

            System.Diagnostics.Debug.WriteLine($"Diff analysis took {stopwatch.ElapsedMilliseconds} ms");
            return diffs;
        }


        /// <summary>
        /// Make sure the newline characters are the same as for \r\n versus \n versus Environment.NewLine
        /// </summary>
        /// <param name="input">The input text</param>
        /// <returns>The string with normalised newline characters</returns>
        private static string NormaliseNewlineWhitespaces(string input)
        {
            return _WhitespaceNormaliseService.NormaliseNewLineCharacters(input);
        }

        private void ApplyDiffHighlighting(string text1, string text2, List<DiffMatchPatch.Diff> diffs)
        {
            // Removal runs before the new transformers are added to each editor's
            // LineTransformers.
            LeftEditor.RemoveAllCustomLineHighlights();
            RightEditor.RemoveAllCustomLineHighlights();

            // Mark any deletions to the left text and additions to the right text
            AbsoluteTextAreaHighlighter transformerTextLeft = new(Brushes.IndianRed, Brushes.Black);
            // Deleted text exists only in the before text, so DELETE offsets are measured against
            // text1 and shown in the left editor. INSERT offsets are measured against text2 and
            // shown in the right editor.
            List<TextAreaIdentifier> linesTextLeft = FindTextAreasForOperation(text1, diffs, DiffMatchPatch.Operation.DELETE);
            transformerTextLeft.TextAreas.AddRange(linesTextLeft);
            LeftEditor.TextArea.TextView.LineTransformers.Add(transformerTextLeft);


            AbsoluteTextAreaHighlighter transformerTextRight = new(Brushes.LightGreen, Brushes.Black);
            List<TextAreaIdentifier> linesTextRight = FindTextAreasForOperation(text2, diffs, DiffMatchPatch.Operation.INSERT);
            transformerTextRight.TextAreas.AddRange(linesTextRight);
            RightEditor.TextArea.TextView.LineTransformers.Add(transformerTextRight);

            // The list is rebuilt from scratch on each analysis, with one item per highlighted
            // area.
            AllDifferences.Clear();
            // for TextBefore, show deletes
            IEnumerable<TextDifferenceItem> differencesBefore = linesTextLeft
                .Select(x => new TextDifferenceItem(x, DiffMatchPatch.Operation.DELETE));

            Add(differencesBefore);

            IEnumerable<TextDifferenceItem> differencesAfter = linesTextRight
                .Select(x => new TextDifferenceItem(x, DiffMatchPatch.Operation.INSERT));

            Add(differencesAfter);


        }

        private void Add(IEnumerable<TextDifferenceItem> items)
        {
            if (!items.Any())
                return;

            // Areas with a zero ChangedCharacterAmount are dropped from the list, although they
            // are still highlighted by the transformers.
            foreach (TextDifferenceItem item in items.Where(x => x.ChangedCharacterAmount != 0))
            {
                AllDifferences.Add(item);
            }
        }



        #region Difference highlighting.


        /// <summary>
        /// For a list of diffs, find which lines contain differences changes
        /// </summary>
        /// <param name="text">The text we're looking at</param>
        /// <param name="operation">Which part of the diff to evaluate</param>
        /// <param name="diffs">The diffs</param>
        /// <returns>A list of lines containing the diffs</returns>
        private static List<TextAreaIdentifier> FindTextAreasForOperation(string text, List<DiffMatchPatch.Diff> diffs, DiffMatchPatch.Operation operation)
        {
            // Character offsets are computed per chunk first, then resolved against the line table
            // of the same text.
            List<LineInfo> textlines = MatchLinesToCharacterOffsets(text);
            List<OffsetInfo> applicableDiffOffsets = FindDiffOffsetsForOperation(diffs, operation);

            return EvaluateTextAreas(textlines, applicableDiffOffsets);
        }

        /// <summary>
        /// Holds the position of one diff chunk inside the text of one side; StartOffset is
        /// zero-based and Length is in characters.
        /// </summary>
        [DebuggerDisplay("Start: {StartOffset}, Length: {Length}, Operation: {Operation}, Content: {ShortTextContent}")]
        private class OffsetInfo(string text, DiffMatchPatch.Operation operation, int startOffset, int length)
        {
            public string Text { get; } = text;
            public string ShortTextContent => Text.Substring(0, Math.Min(Text.Length, 10));
            public DiffMatchPatch.Operation Operation { get; } = operation;
            public int StartOffset { get; } = startOffset;
            public int Length { get; } = length;
        }

        /// <summary>
        /// Walks the diffs and keeps a running offset into one side's text, counting EQUAL chunks
        /// and chunks of the requested operation and skipping the opposite one. Example: EQUAL
        /// "ab", DELETE "cd", INSERT "xy", EQUAL "e". For DELETE this records "cd" at offset 2 in
        /// "abcde". For INSERT it records "xy" at offset 2 in "abxye".
        /// </summary>
        private static List<OffsetInfo> FindDiffOffsetsForOperation(List<DiffMatchPatch.Diff> diffs, DiffMatchPatch.Operation operation)
        {
            List<OffsetInfo> offsetInfos = [];

            int charOffset = 0;
            foreach (DiffMatchPatch.Diff diff in diffs)
            {
                if (diff.operation == operation || diff.operation == DiffMatchPatch.Operation.EQUAL)
                {
                    if (diff.operation == operation)
                    {
                        offsetInfos.Add(new OffsetInfo(diff.text, diff.operation, charOffset, diff.text.Length));
                    }
                    // Calculate the start and end offsets based on all diff matched, only skip the opposite operation
                    charOffset += diff.text.Length;
                }
            }

            return offsetInfos;
        }



        /// <summary>
        /// Concatenates the areas of every offset in diff order, so the result is ordered by
        /// position before the view sorts it by line.
        /// </summary>
        private static List<TextAreaIdentifier> EvaluateTextAreas(List<LineInfo> textlines, List<OffsetInfo> offsets)
        {
            List<TextAreaIdentifier> textAreaIdentifiers = [];
            foreach (OffsetInfo offset in offsets)
            {
                List<TextAreaIdentifier> areaList = EvaluateTextAreas(textlines, offset);
                if (areaList != null)
                    textAreaIdentifiers.AddRange(areaList);
            }

            return textAreaIdentifiers;
        }

        private static List<TextAreaIdentifier> EvaluateTextAreas(List<LineInfo> textlines, OffsetInfo offset)
        {
            List<TextAreaIdentifier> diffTextAreas = [];
            int absoluteOffsetStart = offset.StartOffset;
            int offsetLength = offset.Length;
            // The end offset is exclusive. Example: "cd" at offset 2 gives the range 2 to 4.
            int absoluteOffsetEnd = absoluteOffsetStart + offsetLength; // The difference is actually -1, aka: absoluteOffsetStart + offsetLength - 1; because we're OK with it highlighting the very first offset of the next line

            // Line ranges are inclusive at both ends, and one line's end offset equals the next
            // line's start offset. A boundary index therefore matches two lines, and Find returns
            // the earlier one.
            LineInfo lineStart = textlines.Find(x => x.IndexContainedWithinLine(absoluteOffsetStart));
            LineInfo lineEnd = textlines.Find(x => x.IndexContainedWithinLine(absoluteOffsetEnd));



            // If either end falls outside every line, the chunk yields no areas at all.
            if (lineStart == null || lineEnd == null)
            {
                return diffTextAreas;
            }

            if (lineStart.LineNumber == lineEnd.LineNumber)
            {
                // haven't crossed lines ... simple
                int lineNumber = lineStart.LineNumber;
                TextAreaIdentifier textArea = new(lineNumber, absoluteOffsetStart, absoluteOffsetEnd);
                diffTextAreas.Add(textArea);
            }
            else
            {
                // crossing lines 
                // 1: find lines inbetween
                List<TextAreaIdentifier> linesInbetween = GetLinesBetweenLines(textlines, offset, lineStart, lineEnd);
                if (linesInbetween != null)
                {
                    diffTextAreas.AddRange(linesInbetween);
                }
            }

            return diffTextAreas;
        }

        private static List<TextAreaIdentifier> GetLinesBetweenLines(List<LineInfo> allLines, OffsetInfo offset, LineInfo startingLine, LineInfo endingLine)
        {
            List<TextAreaIdentifier> diffTextAreas = [];



            int diffAbsoluteStartOffset = offset.StartOffset;
            int diffAbsoluteEndOffset = diffAbsoluteStartOffset + offset.Length;


            // tag the difference for the whole length of the starting line if not empty
            if (!string.IsNullOrWhiteSpace(startingLine.LineContent))
            {
                // Taking the minimum caps the first area at its line's end offset. In the example
                // above, min(1 + 3, 3) gives 3.
                int endOfTheLineOrWhereItEnds = Math.Min(diffAbsoluteStartOffset + startingLine.Length, startingLine.AbsoluteEndOffset);
                TextAreaIdentifier lineStart = new(startingLine.LineNumber, diffAbsoluteStartOffset, endOfTheLineOrWhereItEnds);
                diffTextAreas.Add(lineStart);
            }
            // tag the difference for the length of the ending line if not empty
            if (!string.IsNullOrWhiteSpace(endingLine.LineContent))
            {
                TextAreaIdentifier lineEnd = new(endingLine.LineNumber, endingLine.AbsoluteStartOffset, diffAbsoluteEndOffset);
                diffTextAreas.Add(lineEnd);
            }

            // if the ending line is directly after the starting line
            if (endingLine.LineNumber - startingLine.LineNumber == 1)
            {
                return diffTextAreas;
            }


            // tag the difference for each line in between full length
            int linesBetween = endingLine.LineNumber - startingLine.LineNumber - 1;


            for (int i = 1; i <= linesBetween; i++)
            {
                int currentLineNumber = startingLine.LineNumber + i;
                LineInfo currentLine = allLines.Find(x => x.LineNumber == currentLineNumber);
                // we don't expect a null identifier here, but regardless its not like it can be highlighted if it doesn't exist
                // also, skip over empty lines because they surface weird behaviour that would be better off not shown
                if (currentLine == null || string.IsNullOrWhiteSpace(currentLine.LineContent))
                    continue;

                TextAreaIdentifier textAreaIdentifier = new(currentLineNumber, currentLine.AbsoluteStartOffset, currentLine.AbsoluteEndOffset);
                diffTextAreas.Add(textAreaIdentifier);
            }

            return diffTextAreas;
        }

        /// <summary>
        /// LineNumber is 1-based, and Length counts one extra character for the separator.
        /// AbsoluteEndOffset equals AbsoluteStartOffset plus Length, and containment checks include
        /// both ends.
        /// </summary>
        [DebuggerDisplay("Line {LineNumber}, Offsets {AbsoluteStartOffset} - {AbsoluteEndOffset} ({Length} characters), Content: {ShortLineContent}")]
        private class LineInfo(string lineContent, int lineNumber, int length, int absoluteStartOffset, int absoluteEndOffset)
        {
            public string LineContent { get; set; } = lineContent;
            public int LineNumber { get; set; } = lineNumber;
            public int Length { get; set; } = length;
            public int AbsoluteStartOffset { get; set; } = absoluteStartOffset;
            public int AbsoluteEndOffset { get; set; } = absoluteEndOffset;

            public bool IndexContainedWithinLine(int index) => AbsoluteStartOffset <= index && index <= AbsoluteEndOffset;

            public string ShortLineContent => LineContent.Substring(0, Math.Min(LineContent.Length, 10));

        }


        private static List<LineInfo> MatchLinesToCharacterOffsets(string text)
        {
            List<LineInfo> stringLinesAll = [];
            char lineSeparator = '\n';
            int absoluteOffset = 0; // Start at 0

            string[] lines = text.Split(lineSeparator);
            for (int i = 0; i < lines.Length; i++)
            {
                string line = lines[i];
                int lineTextLength = line.Length + 1;
                int lineStartOffset = absoluteOffset; // inclusive
                int lineEndOffset = lineStartOffset + lineTextLength;
                stringLinesAll.Add(new LineInfo(line, i + 1, lineTextLength, lineStartOffset, lineEndOffset));

                absoluteOffset = lineEndOffset;
            }

            return stringLinesAll;
        }



        #endregion


        #region Debug
        /// <summary>
        /// Produces the text stored in AnalysedText, with one diff's ToString output per line.
        /// </summary>
        private string DiffsToString(List<DiffMatchPatch.Diff> diffs)
        {


            System.Text.StringBuilder stringBuilder = new();

            for (int i = 0; i < diffs.Count; i++)
            {
                stringBuilder.AppendLine(diffs[i].ToString());
            }

            return stringBuilder.ToString();
        }

        #endregion
        #region Properties
        /// <summary>
        /// Every plain property below goes through SetProperty, so assigning an equal value raises
        /// no notification.
        /// </summary>
        public ICollectionView AllDifferencesView
        {
            get => _AllDifferencesView;
            set => SetProperty(ref _AllDifferencesView, value);
        }
        public ObservableCollection<TextDifferenceItem> AllDifferences
        {
            get => _AllDifferences;
            set => SetProperty(ref _AllDifferences, value);
        }

        /// <summary>
        /// Differences_SelectionChanged reads this value to decide which lines to scroll to.
        /// </summary>
        public TextDifferenceItem SelectedDifferenceItem
        {
            get => _SelectedDifferenceItem;
            set => SetProperty(ref _SelectedDifferenceItem, value);
        }

        /// <summary>
        /// The text analysed by the DiffText
        /// </summary>
        public string AnalysedText
        {
            get => _AnalysedText;
            set => SetProperty(ref _AnalysedText, value);
        }

        public string CurrentBusyMessage
        {
            get => _CurrentBusyMessage;
            set => SetProperty(ref _CurrentBusyMessage, value);
        }
        /// <summary>
        /// Set to true when a comparison starts and reset to false when it ends, whether or not the
        /// comparison succeeded.
        /// </summary>
        public bool IsBusy
        {
            get => _IsBusy;
            set => SetProperty(ref _IsBusy, value);
        }


        /// <summary>
        /// Show the TextDifference items below
        /// </summary>
        public bool ShowDifferenceItems
        {
            get => _ShowDifferenceItems;
            set => SetProperty(ref _ShowDifferenceItems, value);
        }

        /// <summary>
        /// Show the analysed text
        /// </summary>
        public bool ShowAnalysedText
        {
            get => _ShowAnalysedText;
            set => SetProperty(ref _ShowAnalysedText, value);
        }

        /// <summary>
        /// Read by both wheel handlers on each wheel event, so toggling it takes effect
        /// immediately.
        /// </summary>
        public bool MoveScrollBarsSimultaneously
        {
            get => _MoveScrollBarsSimultaneously;
            set => SetProperty(ref _MoveScrollBarsSimultaneously, value);
        }
        #endregion

        #region VisibleForXaml
        public string TextBefore
        {
            get
            {
                return (string)GetValue(TextBeforeProperty);
            }
            set
            {
                SetValue(TextBeforeProperty, value);
            }
        }

        /// <summary>
        /// Forwards the dependency-property change to INotifyPropertyChanged for bindings that
        /// listen on that interface.
        /// </summary>
        private static void TextBeforePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is TextDifferenceControl updater)
            {
                updater.OnPropertyChanged(nameof(TextBefore));
            }
        }

        public string TextAfter
        {
            get
            {
                return (string)GetValue(TextAfterProperty);
            }
            set
            {
                SetValue(TextAfterProperty, value);
            }
        }

        private static void TextAfterPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is TextDifferenceControl updater)
            {
                updater.OnPropertyChanged(nameof(TextAfter));
            }
        }

        public string HighlightingIdentifier
        {
            get
            {
                return (string)GetValue(HighlightingIdentifierProperty);
            }
            set
            {
                SetValue(HighlightingIdentifierProperty, value);
            }
        }


        public string ExpanderHeaderText
        {
            get => (string)GetValue(ExpanderHeaderTextProperty);
            set => SetValue(ExpanderHeaderTextProperty, value);
        }
        private static void ExpanderHeaderTextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is TextDifferenceControl updater)
            {
                updater.OnPropertyChanged(nameof(ExpanderHeaderText));
            }
        }

        public string InnerHeaderText
        {
            get => (string)GetValue(InnerHeaderTextProperty);
            set => SetValue(InnerHeaderTextProperty, value);
        }
        private static void InnerHeaderTextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is TextDifferenceControl updater)
            {
                updater.OnPropertyChanged(nameof(InnerHeaderText));
            }
        }

        public bool IsReadOnly
        {
            get => (bool)GetValue(IsReadOnlyProperty);
            set => SetValue(IsReadOnlyProperty, value);
        }
        private static void IsReadOnlyPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }
        public double EditorMaxHeight
        {
            get => (double)GetValue(EditorMaxHeightProperty);
            set => SetValue(EditorMaxHeightProperty, value);
        }
        private static void EditorMaxHeightPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {

        }
        public bool IsExpanded
        {
            get => (bool)GetValue(IsExpandedProperty);
            set => SetValue(IsExpandedProperty, value);
        }
        private static void IsExpandedPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is TextDifferenceControl control && e.NewValue is bool newValue)
            {

            }
        }



        #endregion


        #region Mvvm
        /// <summary>
        /// CallerMemberName supplies the calling property's name when none is passed.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string property = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(property));
        }

        /// <summary>
        /// Equals skips both assignment and notification for equal values, including two nulls. An
        /// exception thrown by a PropertyChanged subscriber is caught and written to debug output.
        /// The new value stays assigned.
        /// </summary>
        private void SetProperty<T>(ref T property, T value, [CallerMemberName] string propertyName = "")
        {
            try
            {
                if (Equals(property, value))
                    return;
                property = value;
                OnPropertyChanged(propertyName);
            }
            catch (Exception e)
            {
                System.Diagnostics.Debug.WriteLine(e);
            }
        }

        #endregion






    }

}
