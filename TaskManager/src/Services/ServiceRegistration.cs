using Microsoft.Extensions.DependencyInjection;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public static class ServiceRegistration
{
    /// <summary>
    /// The app's data services, settings stores and server clients: one database context per scope
    /// (per timer tick, per sync pass, per window action), the rest shared. App adds the window-side
    /// services and view models on top.
    /// </summary>
    public static IServiceCollection AddTaskManagerServices(this IServiceCollection services)
    {
        services.AddScoped<AppDbContext>();
        services.AddScoped<TaskService>();
        services.AddScoped<StickyNoteService>();
        services.AddScoped<FolderService>();
        services.AddScoped<TrashService>();
        services.AddScoped<AlarmService>();
        services.AddScoped<AiConversationService>();
        services.AddScoped<AuthService>();
        services.AddScoped<ProjectService>();
        services.AddScoped<FolderFileService>();
        services.AddScoped<AppointmentService>();
        services.AddScoped<TimeTrackingService>();

        services.AddSingleton<UserSession>();
        services.AddSingleton<DataSyncClient>();
        services.AddSingleton<DataSyncEngine>();
        services.AddSingleton<ServerAuthClient>();
        services.AddSingleton<GroupSyncService>();
        services.AddSingleton<RoomSyncService>();
        services.AddSingleton<ActivityLogService>();
        services.AddSingleton<LicenseCache>();
        services.AddSingleton<SubscriptionService>();
        services.AddSingleton<UpdateService>();
        services.AddSingleton<TaskWidgetSettingsService>();
        services.AddSingleton<SecuritySettingsService>();
        services.AddSingleton<StartupSettingsService>();
        services.AddSingleton<StartupRegistryService>();
        services.AddSingleton<SavedLoginService>();
        services.AddSingleton<AiChatSettingsService>();
        services.AddSingleton<SharedNotesConfigService>();
        services.AddSingleton<KanbanSettingsService>();
        return services;
    }
}
