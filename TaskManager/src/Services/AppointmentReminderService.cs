using System.Windows.Threading;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;

namespace TaskManager.Services;

public record AppointmentReminderNotification(int AppointmentId, string Title, string Message, ReminderSoundType Sound);

/// <summary>
/// A single DispatcherTimer, owned by App.xaml.cs — polls
/// <see cref="AppointmentService.GetDueAsync"/> every 10 seconds rather than
/// scheduling one timer per appointment (there can be arbitrarily many, and
/// per-item timers would need teardown/restart on every edit). Each due
/// reminder is raised and then marked fired via
/// <see cref="AppointmentService.MarkReminderFiredAsync"/>.
/// </summary>
public class AppointmentReminderService
{
    private readonly IServiceProvider _serviceProvider;
    private readonly DispatcherTimer _timer;

    public event Action<AppointmentReminderNotification>? ReminderDue;

    public AppointmentReminderService(IServiceProvider serviceProvider)
    {
        _serviceProvider = serviceProvider;
        // A 10-second poll, so a reminder is raised at most about ten seconds after it becomes
        // due.
        _timer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(10) };
        _timer.Tick += async (_, _) => await CheckRemindersAsync();
    }

    public void Start() => _timer.Start();
    public void Stop() => _timer.Stop();

    private async Task CheckRemindersAsync()
    {
        // A new scope per tick means a new AppointmentService and a fresh set of tracked entities
        // for each poll.
        using var scope = _serviceProvider.CreateScope();
        var service = scope.ServiceProvider.GetRequiredService<AppointmentService>();
        var due = await service.GetDueAsync(DateTime.Now);
        foreach (var appt in due)
        {
            // Raised before marking, so a throwing handler skips the mark and the same reminder is
            // raised again next tick. The title goes out both raw and inside the fixed Message
            // text.
            ReminderDue?.Invoke(new AppointmentReminderNotification(
                appt.Id, appt.Title, $"⏰ {appt.Title} — حان موعدك!", appt.ReminderSound));
            await service.MarkReminderFiredAsync(appt.Id);
        }
    }
}
