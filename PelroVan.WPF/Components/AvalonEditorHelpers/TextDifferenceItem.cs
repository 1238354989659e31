using DiffMatchPatch;

namespace PelroVan.WPF.Components.AvalonEditorHelpers
{
    /// <summary>
    /// One entry of the difference list of TextDifferenceControl: a deleted stretch of the text
    /// before or an inserted stretch of the text after.
    /// </summary>
    public class TextDifferenceItem(TextAreaIdentifier textArea, Operation operation)
    {
        public TextAreaIdentifier TextArea { get; } = textArea;
        public Operation Operation { get; } = operation;

        /// <summary>
        /// 1-based line in the text the operation belongs to.
        /// </summary>
        public int Line => TextArea.LineNumber;

        public int ChangedCharacterAmount => TextArea.Length;
    }
}
