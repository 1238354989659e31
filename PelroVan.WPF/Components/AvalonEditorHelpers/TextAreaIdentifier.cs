namespace PelroVan.WPF.Components.AvalonEditorHelpers
{
    /// <summary>
    /// A stretch of one line of a document, given by absolute offsets into the whole text; the end
    /// offset is exclusive and may reach past the line's end.
    /// </summary>
    public class TextAreaIdentifier(int lineNumber, int startOffset, int endOffset)
    {
        /// <summary>
        /// 1-based, as AvalonEdit counts lines.
        /// </summary>
        public int LineNumber { get; } = lineNumber;
        public int StartOffset { get; } = startOffset;
        public int EndOffset { get; } = endOffset;
        public int Length => EndOffset - StartOffset;
    }

    /// <summary>
    /// A whole line of a document, wherever the line stands in the text.
    /// </summary>
    public class FullLineIdentifier(int lineNumber)
    {
        /// <summary>
        /// 1-based, as AvalonEdit counts lines.
        /// </summary>
        public int LineNumber { get; } = lineNumber;
    }
}
