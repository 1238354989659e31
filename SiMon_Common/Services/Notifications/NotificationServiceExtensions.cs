/*
 * Registers the notification manager and the detail handler as singletons and the detail view
 * model as transient. A request for BaseNotificationDetailViewModel yields a new
 * TNotificationViewModel.
 */
using Microsoft.Extensions.DependencyInjection;
using SiMon_Common.ViewModels;

namespace SiMon_Common.Services.Notifications;

public static class NotificationServiceExtensions
{
    public static IServiceCollection AddNotificationManager<TNotificationViewModel>(this IServiceCollection services)
        where TNotificationViewModel : BaseNotificationDetailViewModel
    {
        // The manager's IMessenger and IDispatcherService are not registered here. As a lazily
        // built singleton, the manager receives messages only after it is first resolved.
        services.AddSingleton<INotificationManagerService, NotificationManagerService>();
        services.AddSingleton<INotificationDetailHandler, NotificationDetailHandler>();
            
        services.AddTransient<TNotificationViewModel>();

        services.AddTransient<BaseNotificationDetailViewModel>(provider => provider.GetRequiredService<TNotificationViewModel>());


        return services;
    }
}
