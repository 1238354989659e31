/*
 * Enumerates the offline host options; Unknown, being zero, is the default value.
 */
namespace PelroVan.WPF.Login.Enums {
    public enum HostOfflineModeSelection {
        Unknown,
        ExistingDatabase,
        Docker
    }
}
