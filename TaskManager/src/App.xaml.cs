using System.Diagnostics;
using System.Text.Json;
using System.Windows;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Data;
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.ViewModels;
using TaskManager.Views;

namespace TaskManager;

/// <summary>
/// The start: a task marker handed to a running instance, the services, the database, sign-in,
/// the subscription check, the background work and the main window (or the widgets alone).
/// </summary>
public partial class App : Application
{
    private ServiceProvider? _services;
    /// <summary>The shell, once the main window shows; the widgets-only start has none.</summary>
    private MainViewModel? _shell;

    protected override async void OnStartup(StartupEventArgs e)
    {
        base.OnStartup(e);

        // A .tmge marker opens its task; a running instance takes it over and this one ends.
        int? taskToOpen = null;
        var marker = e.Args.FirstOrDefault(a => a.EndsWith(TaskService.TaskFileExtension, StringComparison.OrdinalIgnoreCase));
        if (marker != null && File.Exists(marker))
        {
            try { taskToOpen = JsonDocument.Parse(File.ReadAllText(marker)).RootElement.GetProperty("TaskId").GetInt32(); }
            catch (Exception ex) when (ex is JsonException or KeyNotFoundException or InvalidOperationException or IOException) { }
            if (taskToOpen is int id && TaskOpenPipe.TryHandOffToRunningInstance(id))
            {
                Shutdown();
                return;
            }
        }
        var widgetsOnly = e.Args.Contains(StartupRegistryService.WidgetArg);

        _services = ConfigureServices();
        InitializeDatabase();
        UpdateService.CleanupOldDownloads();

        var session = _services.GetRequiredService<UserSession>();
        // From the root provider, whose context the view models share; the task list clears it on
        // every load, so the profile edits re-attach the signed-in user (AppDbContext.AttachEdited).
        var auth = _services.GetRequiredService<AuthService>();
        var savedLogin = _services.GetRequiredService<SavedLoginService>();
        // Auto-login signs in with the saved credentials as the sign-in window does (the server
        // first, the local password offline); when that fails, the window shows.
        var saved = savedLogin.Load();
        var user = saved.AutoLoginUserId != null && !string.IsNullOrEmpty(saved.Email) && !string.IsNullOrEmpty(saved.Password)
            ? (await auth.LoginAsync(saved.Email, saved.Password)).User
            : null;
        user ??= new SignInWindow(auth, savedLogin).SignIn();
        if (user == null)
        {
            Shutdown();
            return;
        }
        session.SignIn(user);

        var subscription = _services.GetRequiredService<SubscriptionViewModel>();
        await subscription.RefreshSilentlyAsync();
        StartBackgroundWork();

        var security = _services.GetRequiredService<SecuritySettingsService>().Load();
        // The widgets start alone only past every gate; otherwise the main window asks for them.
        if (widgetsOnly && !subscription.IsLocked && !security.PinLockEnabled)
        {
            ShutdownMode = ShutdownMode.OnLastWindowClose;
            var widgets = _services.GetRequiredService<TaskWidgetWindowManager>();
            widgets.RestoreAll();
            // With no widget configured no window shows, so the app ends here; a later subscription
            // lock closes the widgets, and with the last of them the app.
            if (!widgets.IsOpen) Shutdown();
            subscription.PropertyChanged += (_, e) =>
            {
                if (e.PropertyName == nameof(SubscriptionViewModel.IsLocked) && subscription.IsLocked) widgets.CloseAll();
            };
            return;
        }

        var shell = _shell = _services.GetRequiredService<MainViewModel>();
        shell.ProfileVm.SignOutRequested += SignOut;
        var window = new MainWindow(shell, _services.GetRequiredService<GlobalHotkeyService>(),
            _services.GetRequiredService<IdleMonitorService>(), _services.GetRequiredService<SecuritySettingsService>());
        MainWindow = window;
        ShutdownMode = ShutdownMode.OnMainWindowClose;
        window.Show();
        await shell.LoadAsync();
        shell.ApplyLocks();
        if (taskToOpen is int taskId) window.OpenTask(taskId);
        TaskOpenPipe.StartListening(id => Dispatcher.Invoke(() => window.OpenTask(id)));

        var update = await _services.GetRequiredService<UpdateService>().CheckAsync(TimeSpan.FromSeconds(10));
        if (update != null) await InstallUpdateAsync(update);
    }

    private static ServiceProvider ConfigureServices()
    {
        var services = new ServiceCollection().AddTaskManagerServices();
        // The window-side services: timers on the UI thread, windows, sounds, hotkey, idle lock.
        services.AddSingleton<RoomMembershipService>();
        services.AddSingleton<ReminderService>();
        services.AddSingleton<AppointmentReminderService>();
        services.AddSingleton<AlarmReminderService>();
        services.AddSingleton<AlarmSoundPlayer>();
        services.AddSingleton<StickyNoteWindowManager>();
        services.AddSingleton<TaskWidgetWindowManager>();
        services.AddSingleton<GlobalHotkeyService>();
        services.AddSingleton<IdleMonitorService>();

        // The view models live as long as the window; Home and SmartPeriods share TasksViewModel.
        services.AddSingleton<TasksViewModel>();
        services.AddSingleton<HomeViewModel>();
        services.AddSingleton<SmartPeriodsViewModel>();
        services.AddSingleton<ProjectsViewModel>();
        services.AddSingleton<SubscriptionViewModel>();
        services.AddSingleton<ProfileViewModel>();
        services.AddSingleton<SettingsViewModel>();
        services.AddSingleton<AppointmentsViewModel>();
        services.AddSingleton<TimelineViewModel>();
        services.AddSingleton<AboutViewModel>();
        services.AddSingleton<TrashViewModel>();
        services.AddSingleton<AlarmsViewModel>();
        services.AddSingleton<ReportsViewModel>();
        services.AddSingleton<SharedNotesViewModel>();
        services.AddSingleton<MainViewModel>();
        return services.BuildServiceProvider();
    }

    /// <summary>Creates a new database from the model, then brings an older one up to date.</summary>
    private void InitializeDatabase()
    {
        using var scope = _services!.CreateScope();
        var db = scope.ServiceProvider.GetRequiredService<AppDbContext>();
        db.Database.EnsureCreated();
        db.ApplyManualSchemaPatches();
    }

    /// <summary>The timers run on this (UI) thread; the sync engine starts itself when built.</summary>
    private void StartBackgroundWork()
    {
        _services!.GetRequiredService<DataSyncEngine>();
        var sound = _services.GetRequiredService<AlarmSoundPlayer>();

        var reminders = _services.GetRequiredService<ReminderService>();
        reminders.ReminderDue += n =>
        {
            AlarmSoundPlayer.Resolve(n.Sound).Play();
            ShowReminder(string.IsNullOrWhiteSpace(n.Description) ? n.Title : $"{n.Title}\n\n{n.Description}",
                () => reminders.SnoozeAsync(n.TaskId, 10));
        };
        reminders.Start();

        var appointments = _services.GetRequiredService<AppointmentReminderService>();
        appointments.ReminderDue += n =>
        {
            AlarmSoundPlayer.Resolve(n.Sound).Play();
            // Yes opens the appointment on its tab, when the main window shows the tabs.
            ShowReminder(n.Message, _shell is { SubscriptionVm.IsLocked: false } shell ? () => shell.OpenAppointmentAsync(n.AppointmentId) : null,
                question: "فتح الموعد؟");
        };
        appointments.Start();

        var alarms = _services.GetRequiredService<AlarmReminderService>();
        alarms.ReminderDue += n =>
        {
            sound.StartLooping(n.Sound);
            ShowReminder(n.Title, () => alarms.SnoozeAsync(n.AlarmId, 10), sound.Stop);
        };
        alarms.Start();

        _services.GetRequiredService<RoomMembershipService>().Start();
    }

    /// <summary>
    /// A plain reminder box, shown after the service has marked the reminder fired, so that Yes
    /// (by default: snooze ten minutes, which arms it again) runs <paramref name="onYes"/>.
    /// </summary>
    private void ShowReminder(string text, Func<Task>? onYes, Action? closed = null, string question = "تأجيل التذكير 10 دقائق؟") =>
        Dispatcher.BeginInvoke(() =>
        {
            var answer = MessageBox.Show(onYes == null ? text : text + "\n\n" + question, "تذكير",
                onYes == null ? MessageBoxButton.OK : MessageBoxButton.YesNo, MessageBoxImage.Information);
            closed?.Invoke();
            if (answer == MessageBoxResult.Yes) _ = onYes!();
        });

    /// <summary>
    /// Signs out and shows the sign-in window again: the auto-login is cleared and the app starts
    /// anew, so that the next sign-in runs every start step for that user on fresh services (the
    /// page view models and their timers belong to the user who signed in); this instance closes
    /// its main, note and widget windows as it ends.
    /// </summary>
    private void SignOut()
    {
        _services!.GetRequiredService<UserSession>().SignOut();
        _services.GetRequiredService<SavedLoginService>().ClearAutoLogin();
        Process.Start(Environment.ProcessPath!);
        Shutdown();
    }

    protected override void OnExit(ExitEventArgs e)
    {
        if (_services != null)
        {
            _services.GetRequiredService<StickyNoteWindowManager>().CloseAll();
            _services.GetRequiredService<TaskWidgetWindowManager>().CloseAll();
            _services.GetRequiredService<ReminderService>().Stop();
            _services.GetRequiredService<AppointmentReminderService>().Stop();
            _services.GetRequiredService<AlarmReminderService>().Stop();
            // Disposes the hotkey and idle monitors with the other singletons.
            _services.Dispose();
        }
        base.OnExit(e);
    }

    /// <summary>
    /// Downloads the installer, checks its size and hash, starts it and closes the app. False when
    /// any step fails, so the caller can say the download failed.
    /// </summary>
    public async Task<bool> InstallUpdateAsync(UpdateInfo info)
    {
        try
        {
            var updates = _services!.GetRequiredService<UpdateService>();
            var path = await updates.DownloadAsync(info, new Progress<double>());
            updates.LaunchInstaller(path, info.Version);
            Shutdown();
            return true;
        }
        catch
        {
            return false;
        }
    }
}
