/*
 * Checks for due task reminders every 30 seconds on the dispatcher thread once Start is called.
 * For each due task it raises ReminderDue and then asks TaskService to mark that reminder fired.
 * Each check and each snooze creates its own DI scope to resolve TaskService, so no scoped
 * instance is kept between calls.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Threading;
using Microsoft.Extensions.DependencyInjection;

namespace TaskManager.Services;

public record ReminderNotification(int TaskId, string Title, string? Description, Models.ReminderSoundType Sound);

public class ReminderService
{
    private readonly IServiceProvider _serviceProvider;
    private readonly DispatcherTimer _timer;

    public event Action<ReminderNotification>? ReminderDue;

    public ReminderService(IServiceProvider serviceProvider)
    {
        _serviceProvider = serviceProvider;
        _timer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(30) };
        _timer.Tick += async (_, _) => await CheckRemindersAsync();
    }

    public void Start() => _timer.Start();

    public void Stop() => _timer.Stop();

    private async Task CheckRemindersAsync()
    {
        using var scope = _serviceProvider.CreateScope();
        var taskService = scope.ServiceProvider.GetRequiredService<TaskService>();
        var due = await taskService.GetDueRemindersAsync(DateTime.Now);
        foreach (var task in due)
        {
            ReminderDue?.Invoke(new ReminderNotification(task.Id, task.Title, task.Description, task.ReminderSound));
            // Marking comes after the event is raised, so handlers see the reminder before it is
            // recorded as fired. If marking throws, the remaining tasks in this batch are not
            // raised.
            await taskService.MarkReminderFiredAsync(task.Id);
        }
    }

    public async Task SnoozeAsync(int taskId, int minutes)
    {
        using var scope = _serviceProvider.CreateScope();
        var taskService = scope.ServiceProvider.GetRequiredService<TaskService>();
        await taskService.SnoozeReminderAsync(taskId, minutes);
    }
}
