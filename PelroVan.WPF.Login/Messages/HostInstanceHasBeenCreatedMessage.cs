/*
 * Message record that carries a task whose result is an OfflineHostParameter, so receivers await
 * it themselves.
 */
using System.Threading.Tasks;
using SiMon_Common.Models;

namespace PelroVan.WPF.Login.Messages;

public record HostInstanceHasBeenCreatedMessage(Task<OfflineHostParameter> StartupParameterTask);
