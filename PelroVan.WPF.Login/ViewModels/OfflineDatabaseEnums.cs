/*
 * Enumerates offline database sources, with Unset as the zero default, and a two-valued database
 * test type.
 */
using Docker.DotNet.Models;
using SiMon_Classes;
using PelroVan.WPF.Login.Enums;
using PelroVan.WPF.Login.Interfaces;
using PelroVan.WPF.Login.Models;

namespace PelroVan.WPF.Login.ViewModels {
    public enum OfflineDatabaseMode {
        Unset,
        ExistingDatabaseService,
        DockerSQLServer
    }

    public enum TestDBType {
        BothOrConfig,
        History
    }
}
