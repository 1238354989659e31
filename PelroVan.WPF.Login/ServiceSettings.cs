/*
 * Holds the settings a login service needs: a logging system name and an owning MetroWindow, both
 * required at creation.
 */
using MahApps.Metro.Controls;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using SiMon_Common.Interfaces.Services;
using PelroVan.WPF.Login.Models;
using PelroVan.WPF.Login.Services;

namespace PelroVan.WPF.Login;

public class ServiceSettings
{
    public required string LoggingSystemName { get; init; }

    public required MetroWindow Owner { get; init; }
}
