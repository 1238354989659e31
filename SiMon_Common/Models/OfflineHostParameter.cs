using SiMon_Classes;
using SiMon_Host.Instance;

namespace SiMon_Common.Models;

/// <summary>
/// A host instance built for offline work, with the settings it was built from.
/// </summary>
public record OfflineHostParameter(IHostInstance HostInstance, HostStartupSettings StartupSettings, clsIniOutput DatabaseSettings);
