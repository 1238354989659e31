/*
 * Names the actions available on one profile or on a profile group, and the layouts for displaying
 * profiles.
 */
namespace PelroVan.WPF.Login {
    public enum ProfileActionType { Connect, OpenSettings, RemoveStoredPassword, RemoveProfileFromBag, RemoveProfile }
    public enum ProfileGroupActionType { Settings,  Remove, SetExpanded, SetCollapsed}
    public enum ProfilesDisplayMode { GroupedListSlim, GroupedList, GroupedTiles }
}
