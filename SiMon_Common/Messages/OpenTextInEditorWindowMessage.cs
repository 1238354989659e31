/*
 * Carries a window title, the editor text and an OpenAsDialog flag that defaults to true; it does
 * not implement IMessage.
 */
namespace SiMon_Common.Messages
{
    public class OpenTextInEditorWindowMessage
    {
        public OpenTextInEditorWindowMessage(string windowTitle, string editorText, bool openAsDialog = true)
        {
            this.WindowTitle = windowTitle;
            this.EditorText = editorText;
            this.OpenAsDialog = openAsDialog;
        }

        public string WindowTitle { get; }

        public string EditorText { get; }

        public bool OpenAsDialog { get; }
    }
}
