using ICSharpCode.AvalonEdit.Document;
using ICSharpCode.AvalonEdit.Rendering;
using System.Windows.Media;

namespace PelroVan.WPF.Components.AvalonEditorHelpers
{
    /// <summary>
    /// Colours the stretches named by absolute offsets, each clipped to its own line.
    /// </summary>
    public class AbsoluteTextAreaHighlighter(Brush backgroundBrush, Brush foregroundBrush) : DocumentColorizingTransformer
    {
        public List<TextAreaIdentifier> TextAreas { get; } = [];

        protected override void ColorizeLine(DocumentLine line)
        {
            foreach (TextAreaIdentifier area in TextAreas.Where(x => x.LineNumber == line.LineNumber))
            {
                int start = Math.Max(area.StartOffset, line.Offset);
                int end = Math.Min(area.EndOffset, line.EndOffset);
                if (start >= end) continue;

                ChangeLinePart(start, end, element => TextAreaHighlighting.Apply(element, backgroundBrush, foregroundBrush));
            }
        }
    }

    /// <summary>
    /// Colours whole lines, named by their line numbers.
    /// </summary>
    public class RelativeTextAreaHighlighter(Brush backgroundBrush, Brush foregroundBrush) : DocumentColorizingTransformer
    {
        public List<FullLineIdentifier> TextAreas { get; } = [];

        protected override void ColorizeLine(DocumentLine line)
        {
            if (line.Length == 0 || !TextAreas.Any(x => x.LineNumber == line.LineNumber)) return;

            ChangeLinePart(line.Offset, line.EndOffset, element => TextAreaHighlighting.Apply(element, backgroundBrush, foregroundBrush));
        }
    }

    internal static class TextAreaHighlighting
    {
        /// <summary>
        /// A null brush leaves that colour as the syntax highlighting set it.
        /// </summary>
        public static void Apply(VisualLineElement element, Brush backgroundBrush, Brush foregroundBrush)
        {
            if (backgroundBrush is not null) element.TextRunProperties.SetBackgroundBrush(backgroundBrush);
            if (foregroundBrush is not null) element.TextRunProperties.SetForegroundBrush(foregroundBrush);
        }
    }
}
