// Stand-in for AvalonEdit's rendering (ICSharpCode.AvalonEdit.Rendering): the text view asks its line
// transformers for the parts of each visible line to colour, and paints their backgrounds behind the text (the text itself
// is drawn in one colour, so foreground changes are kept but not shown).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using ICSharpCode.AvalonEdit.Document;

namespace ICSharpCode.AvalonEdit.Rendering
{
    public interface ITextRunConstructionContext
    {
        TextDocument Document { get; }

        DocumentLine Line { get; }
    }

    public interface IVisualLineTransformer
    {
        void Transform(ITextRunConstructionContext context, IList<VisualLineElement> elements);
    }

    public class VisualLineElementTextRunProperties
    {
        public Brush ForegroundBrush { get; private set; }

        public Brush BackgroundBrush { get; private set; }

        public void SetForegroundBrush(Brush brush) => ForegroundBrush = brush;

        public void SetBackgroundBrush(Brush brush) => BackgroundBrush = brush;
    }

    /// <summary>A part of a line, from StartOffset to EndOffset in the document.</summary>
    public class VisualLineElement
    {
        public VisualLineElement(int startOffset, int endOffset)
        {
            StartOffset = startOffset;
            EndOffset = endOffset;
        }

        public int StartOffset { get; }

        public int EndOffset { get; }

        public VisualLineElementTextRunProperties TextRunProperties { get; } = new();
    }

    /// <summary>Colours parts of document lines: ColorizeLine is called for each line shown.</summary>
    public abstract class DocumentColorizingTransformer : IVisualLineTransformer
    {
        private IList<VisualLineElement> _Elements;

        protected ITextRunConstructionContext CurrentContext { get; private set; }

        public void Transform(ITextRunConstructionContext context, IList<VisualLineElement> elements)
        {
            CurrentContext = context;
            _Elements = elements;
            try
            {
                ColorizeLine(context.Line);
            }
            finally
            {
                CurrentContext = null;
                _Elements = null;
            }
        }

        protected abstract void ColorizeLine(DocumentLine line);

        /// <summary>Applies the action to the part of the current line between the two document offsets.</summary>
        protected void ChangeLinePart(int startOffset, int endOffset, Action<VisualLineElement> action)
        {
            var line = CurrentContext.Line;
            var start = Math.Max(startOffset, line.Offset);
            var end = Math.Min(endOffset, line.EndOffset);
            if (end < start) return;
            var element = new VisualLineElement(start, end);
            action(element);
            _Elements.Add(element);
        }
    }

    /// <summary>Lies behind the editing box of a TextArea and paints the backgrounds the transformers ask for.</summary>
    public class TextView : FrameworkElement
    {
        private readonly TextBox _Box;
        private readonly Func<TextDocument> _Document;

        internal TextView(TextBox box, Func<TextDocument> document)
        {
            _Box = box;
            _Document = document;
            IsHitTestVisible = false;
            ClipToBounds = true;
            LineTransformers.CollectionChanged += (_, _) => InvalidateVisual();
        }

        public ObservableCollection<IVisualLineTransformer> LineTransformers { get; } = new();

        public Brush LinkTextForegroundBrush { get; set; } = Brushes.Blue;

        public Brush LinkTextBackgroundBrush { get; set; } = Brushes.Transparent;

        protected override void OnRender(DrawingContext drawingContext)
        {
            var document = _Document();
            if (document is null || LineTransformers.Count == 0) return;
            var first = _Box.GetFirstVisibleLineIndex();
            var last = Math.Min(_Box.GetLastVisibleLineIndex(), document.LineCount - 1);
            if (first < 0) return;

            for (var index = first; index <= last; index++)
            {
                var line = document.GetLineByNumber(index + 1);
                var elements = new List<VisualLineElement>();
                var context = new Context(document, line);
                foreach (var transformer in LineTransformers) transformer.Transform(context, elements);

                foreach (var element in elements)
                {
                    var brush = element.TextRunProperties.BackgroundBrush;
                    if (brush is null) continue;
                    var startRect = _Box.GetRectFromCharacterIndex(element.StartOffset);
                    var wholeLine = element.StartOffset <= line.Offset && element.EndOffset >= line.EndOffset;
                    var right = wholeLine ? ActualWidth : _Box.GetRectFromCharacterIndex(element.EndOffset).Left;
                    var left = wholeLine ? 0 : startRect.Left;
                    if (startRect.IsEmpty || right <= left) continue;
                    drawingContext.DrawRectangle(brush, null, new Rect(left, startRect.Top, right - left, startRect.Height));
                }
            }
        }

        private sealed record Context(TextDocument Document, DocumentLine Line) : ITextRunConstructionContext;
    }
}
