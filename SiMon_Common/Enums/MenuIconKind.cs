namespace SiMon_Common.Enums;

/// <summary>
/// The icons a menu entry can show; the WPF part maps each to its icon font.
/// </summary>
public enum MenuIconKind
{
    None,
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
    Help
}
