namespace SiMon_Common.Enums
{
    /// <summary>
    /// Implicit values start at 0 in declaration order. Inserting a member shifts every later
    /// value.
    /// </summary>
    public enum DialogIconKind
    {
        None,
        Information,
        Exclamation,
        QuestionMark,
        Warning,
        Error,
        Save,
        Transfer,
        Activity,
        Annotation,
        Functions,
        Variables,
        Database,
        Files,
        ArrowLeft,
        ArrowRight,
        ArrowDown,
        ArrowUp,
        SpellCheck,
        Add,
        Remove,
        Download,
        Upload,
        Teamviewer,
        Putty,
        Anydesk,
        PuTTYgen,
        Vnc,
        Auth,
        Ftp,
        Folders,
        Folder,
        OpenTicket,
        Exe,
        Network,
        Network1,
        Network2,
        Network3,
        Network4,
        Switch,
        Arrow,
        MySql,
        Folder2,
        FolderStarred,
        Help,
        Question = QuestionMark
    }
}
