using System.Globalization;
using System.Windows;
using CommunityToolkit.Mvvm.DependencyInjection;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.Controls;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using PelroVan.WPF.Login;
using PelroVan.WPF.Login.Enums;
using PelroVan.WPF.Services;
using PelroVan.WPF.Windows;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Services;
using SiMon_Common.Services.Docker;
using SiMon_Host.Instance;
using SimonVis;

namespace ClientExample;

/// <summary>
/// Opens the online/offline selection; after an online login it shows the viewer with the login's
/// socket, start schema and user tag, after an offline selection the local host window; it ends
/// when that window closes.
/// </summary>
public partial class App : Application
{
    protected override async void OnStartup(StartupEventArgs e)
    {
        base.OnStartup(e);
        var culture = CultureInfo.CurrentCulture;

        // The router that logins with ForceRouter go through: this machine unless the command line
        // names another (--router-ip, --router-port).
        var configuration = new ConfigurationBuilder()
            .AddInMemoryCollection(new Dictionary<string, string?> { ["router-ip"] = "127.0.0.1", ["router-port"] = "80" })
            .AddCommandLine(e.Args)
            .Build();

        // The services the selection window takes from its caller; the local host window takes the
        // messenger from Ioc.Default.
        var localStorage = new DefaultLocalStorageService(new DefaultCredentialService(new WindowsCredentialHandler()));
        var services = new ServiceCollection()
            .AddSingleton<IHostInstanceBuilder, HostInstanceBuilderStandIn>()
            .AddSingleton<IMsSqlDockerDatabaseService>(new MsSqlDockerDatabaseService(new DockerService(), localStorage))
            .AddSingleton<IConfiguration>(configuration)
            .AddSingleton<IMessenger>(WeakReferenceMessenger.Default)
            .BuildServiceProvider();
        Ioc.Default.ConfigureServices(services);

        var selection = new OnlineOrOfflineSelectionWindow(services, initCulture: culture);
        selection.ShowDialog();

        if (selection.DialogResult == OnlineOrOfflineResult.Offline)
        {
            var offline = await selection.OfflineHostStartupParameterTask;
            var localHost = new LocalHostWindow(offline, initCulture: culture);
            localHost.Closed += async (_, _) =>
            {
                await offline.HostInstance.StopHostAndWaitForFinish();
                Shutdown();
            };
            localHost.Show();
            return;
        }

        var login = selection.OnlineLoginAttemptResult;
        if (selection.DialogResult != OnlineOrOfflineResult.Online || login is not { WasSuccessful: true })
        {
            Shutdown();
            return;
        }

        var window = new MetroWindow { Title = "SiMon", Width = 1280, Height = 800 };
        var dialogService = new MetroDialogService(localStorage, new WeakReferenceMessenger());
        await dialogService.Init(window);

        var viewer = new ViewerControl(dialogService, culture);
        viewer.SetWindowTitle += title => window.Title = title;
        viewer.WantsToQuit += (_, _) => window.Close();
        window.Content = viewer;
        window.Closed += (_, _) =>
        {
            viewer.CleanUp();
            Shutdown();
        };
        window.Show();

        await viewer.Init(login.Profile, login.ResultingSocket, login.StartupSchema, login.UserXamlTag);

        // Tells of a newer viewer version for the host's network, if the version service knows one.
        var versionService = new DefaultVersionNumberService(new clsSimpleLogger("ClientExample"));
        var update = await versionService.CheckViewerUpdateAvailable(login.Profile?.HostIdentifier ?? "");
        if (update != null && update.UpdatedVersion > update.CurrentVersion)
            new winNewVersionNotification(update) { Owner = window }.Show();
    }
}
