/*
 * Immutable records used as messages: a chosen host mode with an optional startup task, an offline
 * mode choice, and Docker image pull progress.
 */
using System.Threading.Tasks;
using Docker.DotNet.Models;
using SiMon_Common.Models;
using PelroVan.WPF.Login.Enums;

namespace PelroVan.WPF.Login.Messages
{
    /// <summary>
    /// StartupTask defaults to null and its result may also be null, so receivers must check both.
    /// </summary>
    public record HostModeHasBeenSelectedMessage(OnlineOrOfflineResult Mode, Task<OfflineHostParameter?>? StartupTask = default);
    public record HostOfflineModeHasBeenSelectedMessage(HostOfflineModeSelection Mode);
    public record PullingDockerImageMessage(JSONMessage Message);
}
