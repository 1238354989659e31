using SiMon_Common.Enums;

using MahApps.Metro.IconPacks;

namespace PelroVan.WPF.Utility
{
    /// <summary>
    /// Provides conversion helpers that translate framework-neutral icon enumerations into the
/// MahApps.Metro ForkAwesome icon kinds consumed by the WPF presentation layer of the
/// SiMon application. The class offers several mapping utilities between
/// <see cref="DialogIconKind"/> and <see cref="MenuIconKind"/> as well as their corresponding
/// <see cref="PackIconForkAwesomeKind"/> counterparts used throughout the UI.
    /// </summary>
    /// <list type="bullet">
    /// <item>Maps <see cref="DialogIconKind"/> -> <see cref="PackIconForkAwesomeKind"/>.</item>
    /// <item>Maps <see cref="MenuIconKind"/> -> <see cref="PackIconForkAwesomeKind"/>.</item>
    /// <item>Maps <see cref="PackIconForkAwesomeKind"/> -> <see cref="DialogIconKind"/>.</item>
    /// <item>Maps <see cref="PackIconForkAwesomeKind"/> -> <see cref="MenuIconKind"/>.</item>
    /// </list>
    /// <remarks>
    /// All methods are pure static projections and do not allocate WPF resources
    /// unless the caller takes additional steps. Unknown values always map to the
    /// <see cref="PackIconForkAwesomeKind.None"/> or the neutral enum variant
    /// (e.g., <see cref="DialogIconKind.None"/> / <see cref="MenuIconKind.None"/>) so that
    /// callers can safely fall back without null checks.
    /// </remarks>
    public static class IconKindTranslator
    {
        /// <summary>
        /// Converts a <see cref="DialogIconKind"/> into its corresponding MahApps.Metro
        /// <see cref="PackIconForkAwesomeKind"/> value used by the UI layer.
        /// </summary>
        /// <param name="iconKind">The dialog icon kind to convert.</param>
        /// <returns>
        /// The matching <see cref="PackIconForkAwesomeKind"/> instance; if the supplied value
        /// is not recognized, <see cref="PackIconForkAwesomeKind.None"/> is returned.
        /// </returns>
        public static PackIconForkAwesomeKind ToForkAwesome(DialogIconKind iconKind) =>
            iconKind switch
            {
                DialogIconKind.None => PackIconForkAwesomeKind.None,
                DialogIconKind.Teamviewer => PackIconForkAwesomeKind.Laptop,
                DialogIconKind.Putty => PackIconForkAwesomeKind.Eye,
                DialogIconKind.Anydesk => PackIconForkAwesomeKind.Safari,
                DialogIconKind.PuTTYgen => PackIconForkAwesomeKind.EyeSlash,
                DialogIconKind.Vnc => PackIconForkAwesomeKind.UserCircle,
                DialogIconKind.Auth => PackIconForkAwesomeKind.FontAwesome,
                DialogIconKind.Ftp => PackIconForkAwesomeKind.ExternalLink,
                DialogIconKind.Folders => PackIconForkAwesomeKind.Activitypub,
                DialogIconKind.Folder => PackIconForkAwesomeKind.PowerOff,
                DialogIconKind.OpenTicket => PackIconForkAwesomeKind.Cog,
                DialogIconKind.Exe => PackIconForkAwesomeKind.Sort,
                DialogIconKind.Network => PackIconForkAwesomeKind.Desktop,
                DialogIconKind.Network1 => PackIconForkAwesomeKind.FileImageO,
                DialogIconKind.Network2 => PackIconForkAwesomeKind.ArrowLeft,
                DialogIconKind.Network3 => PackIconForkAwesomeKind.ArrowRight,
                DialogIconKind.Network4 => PackIconForkAwesomeKind.ArrowDown,
                DialogIconKind.Switch => PackIconForkAwesomeKind.ArrowsV,
                DialogIconKind.Arrow => PackIconForkAwesomeKind.Table,
                DialogIconKind.MySql => PackIconForkAwesomeKind.Refresh,
                DialogIconKind.Folder2 => PackIconForkAwesomeKind.User,
                DialogIconKind.FolderStarred => PackIconForkAwesomeKind.EllipsisV,
                DialogIconKind.Help => PackIconForkAwesomeKind.WindowClose,
                _ => PackIconForkAwesomeKind.None,
            };

        /// <summary>
        /// Converts a <see cref="MenuIconKind"/> into its corresponding MahApps.Metro
        /// <see cref="PackIconForkAwesomeKind"/> representation.
        /// </summary>
        /// <param name="iconKind">The menu icon kind to convert.</param>
        /// <returns>
        /// The matching <see cref="PackIconForkAwesomeKind"/> value; when the
        /// requested <see cref="MenuIconKind"/> is unknown, <see cref="PackIconForkAwesomeKind.None"/> is returned.
        /// </returns>
        public static PackIconForkAwesomeKind ToForkAwesome(MenuIconKind iconKind) =>
            iconKind switch
            {
                MenuIconKind.None => PackIconForkAwesomeKind.None,
                MenuIconKind.Teamviewer => PackIconForkAwesomeKind.Laptop,
                MenuIconKind.Putty => PackIconForkAwesomeKind.Eye,
                MenuIconKind.Anydesk => PackIconForkAwesomeKind.Safari,
                MenuIconKind.PuTTYgen => PackIconForkAwesomeKind.EyeSlash,
                MenuIconKind.Vnc => PackIconForkAwesomeKind.UserCircle,
                MenuIconKind.Auth => PackIconForkAwesomeKind.FontAwesome,
                MenuIconKind.Ftp => PackIconForkAwesomeKind.ExternalLink,
                MenuIconKind.Folders => PackIconForkAwesomeKind.Activitypub,
                MenuIconKind.Folder => PackIconForkAwesomeKind.PowerOff,
                MenuIconKind.OpenTicket => PackIconForkAwesomeKind.Cog,
                MenuIconKind.Exe => PackIconForkAwesomeKind.Sort,
                MenuIconKind.Network => PackIconForkAwesomeKind.Desktop,
                MenuIconKind.Network1 => PackIconForkAwesomeKind.FileImageO,
                MenuIconKind.Network2 => PackIconForkAwesomeKind.ArrowLeft,
                MenuIconKind.Network3 => PackIconForkAwesomeKind.ArrowRight,
                MenuIconKind.Network4 => PackIconForkAwesomeKind.ArrowDown,
                MenuIconKind.Switch => PackIconForkAwesomeKind.ArrowsV,
                MenuIconKind.Arrow => PackIconForkAwesomeKind.Table,
                MenuIconKind.MySql => PackIconForkAwesomeKind.Refresh,
                MenuIconKind.Folder2 => PackIconForkAwesomeKind.User,
                MenuIconKind.FolderStarred => PackIconForkAwesomeKind.EllipsisV,
                MenuIconKind.Help => PackIconForkAwesomeKind.WindowClose,
                _ => PackIconForkAwesomeKind.None,
            };

        /// <summary>
        /// Converts a <see cref="PackIconForkAwesomeKind"/> into its corresponding
        /// <see cref="DialogIconKind"/> representation.
        /// </summary>
        /// <param name="iconKind">The ForkAwesome icon kind to convert.</param>
        /// <returns>
        /// The matching <see cref="DialogIconKind"/> value; when the supplied
        /// icon kind is unknown, <see cref="DialogIconKind.None"/> is returned.
        /// </returns>
        public static DialogIconKind FromForkAwesomeToDialogIcon(PackIconForkAwesomeKind iconKind) =>
            iconKind switch
            {
                PackIconForkAwesomeKind.None => DialogIconKind.None,
                PackIconForkAwesomeKind.Laptop => DialogIconKind.Teamviewer,
                PackIconForkAwesomeKind.Eye => DialogIconKind.Putty,
                PackIconForkAwesomeKind.Safari => DialogIconKind.Anydesk,
                PackIconForkAwesomeKind.EyeSlash => DialogIconKind.PuTTYgen,
                PackIconForkAwesomeKind.UserCircle => DialogIconKind.Vnc,
                PackIconForkAwesomeKind.FontAwesome => DialogIconKind.Auth,
                PackIconForkAwesomeKind.ExternalLink => DialogIconKind.Ftp,
                PackIconForkAwesomeKind.Activitypub => DialogIconKind.Folders,
                PackIconForkAwesomeKind.PowerOff => DialogIconKind.Folder,
                PackIconForkAwesomeKind.Cog => DialogIconKind.OpenTicket,
                PackIconForkAwesomeKind.Sort => DialogIconKind.Exe,
                PackIconForkAwesomeKind.Desktop => DialogIconKind.Network,
                PackIconForkAwesomeKind.FileImageO => DialogIconKind.Network1,
                PackIconForkAwesomeKind.ArrowLeft => DialogIconKind.Network2,
                PackIconForkAwesomeKind.ArrowRight => DialogIconKind.Network3,
                PackIconForkAwesomeKind.ArrowDown => DialogIconKind.Network4,
                PackIconForkAwesomeKind.ArrowsV => DialogIconKind.Switch,
                PackIconForkAwesomeKind.Table => DialogIconKind.Arrow,
                PackIconForkAwesomeKind.Refresh => DialogIconKind.MySql,
                PackIconForkAwesomeKind.User => DialogIconKind.Folder2,
                PackIconForkAwesomeKind.EllipsisV => DialogIconKind.FolderStarred,
                PackIconForkAwesomeKind.WindowClose => DialogIconKind.Help,
                _ => DialogIconKind.None,
            };

        /// <summary>
        /// Converts a <see cref="PackIconForkAwesomeKind"/> into its corresponding
        /// <see cref="MenuIconKind"/> representation.
        /// </summary>
        /// <param name="iconKind">The ForkAwesome icon kind to convert.</param>
        /// <returns>
        /// The matching <see cref="MenuIconKind"/> value; when the supplied
        /// icon kind is unknown, <see cref="MenuIconKind.None"/> is returned so that
        /// callers can freely fall back without branching.
        /// </returns>
        public static MenuIconKind FromForkAwesomeToMenuIcon(PackIconForkAwesomeKind iconKind) =>
            iconKind switch
            {
                PackIconForkAwesomeKind.None => MenuIconKind.None,
                PackIconForkAwesomeKind.Laptop => MenuIconKind.Teamviewer,
                PackIconForkAwesomeKind.Eye => MenuIconKind.Putty,
                PackIconForkAwesomeKind.Safari => MenuIconKind.Anydesk,
                PackIconForkAwesomeKind.EyeSlash => MenuIconKind.PuTTYgen,
                PackIconForkAwesomeKind.UserCircle => MenuIconKind.Vnc,
                PackIconForkAwesomeKind.FontAwesome => MenuIconKind.Auth,
                PackIconForkAwesomeKind.ExternalLink => MenuIconKind.Ftp,
                PackIconForkAwesomeKind.Activitypub => MenuIconKind.Folders,
                PackIconForkAwesomeKind.PowerOff => MenuIconKind.Folder,
                PackIconForkAwesomeKind.Cog => MenuIconKind.OpenTicket,
                PackIconForkAwesomeKind.Sort => MenuIconKind.Exe,
                PackIconForkAwesomeKind.Desktop => MenuIconKind.Network,
                PackIconForkAwesomeKind.FileImageO => MenuIconKind.Network1,
                PackIconForkAwesomeKind.ArrowLeft => MenuIconKind.Network2,
                PackIconForkAwesomeKind.ArrowRight => MenuIconKind.Network3,
                PackIconForkAwesomeKind.ArrowDown => MenuIconKind.Network4,
                PackIconForkAwesomeKind.ArrowsV => MenuIconKind.Switch,
                PackIconForkAwesomeKind.Table => MenuIconKind.Arrow,
                PackIconForkAwesomeKind.Refresh => MenuIconKind.MySql,
                PackIconForkAwesomeKind.User => MenuIconKind.Folder2,
                PackIconForkAwesomeKind.EllipsisV => MenuIconKind.FolderStarred,
                PackIconForkAwesomeKind.WindowClose => MenuIconKind.Help,
                _ => MenuIconKind.None,
            };
    }
}
