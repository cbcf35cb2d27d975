using System.Windows.Threading;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// The notification raised by <see cref="AlarmReminderService"/>'s 30-second
/// poll — see <see cref="AppointmentReminderService"/>'s doc for why there's
/// no per-item timer. After firing, a daily alarm advances its own
/// <see cref="TaskManager.Models.Alarm.Time"/> by one day (staying enabled)
/// instead of being marked <c>Fired = true</c> the way a one-time alarm is —
/// otherwise it would never match "due" again on a later day.
/// </summary>
public record AlarmReminderNotification(int AlarmId, string Title, ReminderSoundType Sound);

public class AlarmReminderService
{
    private readonly IServiceProvider _serviceProvider;
    private readonly DispatcherTimer _timer;

    public event Action<AlarmReminderNotification>? ReminderDue;

    public AlarmReminderService(IServiceProvider serviceProvider)
    {
        _serviceProvider = serviceProvider;
        // A 30-second poll, so an alarm can sound up to about 30 seconds after its Time.
        _timer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(30) };
        // Ticks run on the dispatcher thread, so ReminderDue handlers can touch WPF objects
        // directly.
        _timer.Tick += async (_, _) => await CheckAlarmsAsync();
    }

    public void Start() => _timer.Start();
    public void Stop() => _timer.Stop();

    private async Task CheckAlarmsAsync()
    {
        // A fresh scope per tick gives a new AlarmService and its dependencies, so nothing tracked
        // carries over between polls.
        using var scope = _serviceProvider.CreateScope();
        var service = scope.ServiceProvider.GetRequiredService<AlarmService>();
        var due = await service.GetDueAsync(DateTime.Now);
        foreach (var alarm in due)
        {
            // An alarm without a title falls back to a generic wake-up text.
            var title = string.IsNullOrWhiteSpace(alarm.Title) ? "⏰ حان وقت المنبه" : "⏰ " + alarm.Title;
            // Raised before marking. If a handler throws, the mark is skipped and the alarm is
            // still due on the next tick.
            ReminderDue?.Invoke(new AlarmReminderNotification(alarm.Id, title, alarm.Sound));
            await service.MarkFiredAsync(alarm.Id);
        }
    }

    /// <summary>Re-arms one alarm for <paramref name="minutes"/> from now — the
    /// full-screen window's Snooze button.</summary>
    public async Task SnoozeAsync(int alarmId, int minutes)
    {
        // Uses its own scope, separate from any poll in progress.
        using var scope = _serviceProvider.CreateScope();
        var service = scope.ServiceProvider.GetRequiredService<AlarmService>();
        await service.SnoozeAsync(alarmId, minutes);
    }
}
