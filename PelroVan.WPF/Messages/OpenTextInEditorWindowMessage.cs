/*
 * Plain data message with a window title and the editor text; OpenAsDialog is true when the caller
 * leaves it out.
 */
namespace PelroVan.WPF.Messages;

public class OpenTextInEditorWindowMessage
{
    public string WindowTitle { get; }
    public string EditorText { get; }
    public bool OpenAsDialog { get; }

    public OpenTextInEditorWindowMessage(string windowTitle, string editorText, bool openAsDialog = true)
    {
        WindowTitle = windowTitle;
        EditorText = editorText;
        OpenAsDialog = openAsDialog;
    }
}
