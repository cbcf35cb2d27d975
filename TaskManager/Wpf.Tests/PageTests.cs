/*
 * Drives AlarmsViewModel and ReportsViewModel, both built from the harness service provider, and
 * checks them against the services behind them. The alarm test fills the view model's Draft and
 * saves through its commands. It then uses AlarmService directly to mark, query and delete, and
 * reloads the page. The reports test seeds projects, tasks and closed time entries before loading
 * the report.
 */
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.ViewModels;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>The alarms and reports pages' view models, which hold no WPF type, on the services as the app joins them.</summary>
public class PageTests
{
    [Fact]
    public async Task TheAlarmsPageAddsAndEditsAnAlarmWhichRingsAgainAfterAnEdit()
    {
        using var h = new AppHarness();
        var service = h.Get<AlarmService>();
        var page = new AlarmsViewModel(h.Services);
        (page.Draft.Title, page.Draft.Time) = ("استيقاظ", DateTime.Now.AddMinutes(-1));
        await page.SaveAlarmCommand.ExecuteAsync(null);
        var alarm = page.Alarms.Single();
        // Marking the alarm fired before the edit lets the checks below show that saving an edit
        // clears Fired and makes it due again.
        await service.MarkFiredAsync(alarm.Id);

        page.EditAlarmCommand.Execute(alarm);
        (page.Draft.Title, page.Draft.RepeatDaily, page.Draft.Sound) = ("صلاة", true, ReminderSoundType.Bell);
        await page.SaveAlarmCommand.ExecuteAsync(null);

        Assert.Equal([("صلاة", true, ReminderSoundType.Bell, false)], page.Alarms.Select(a => (a.Title, a.RepeatDaily, a.Sound, a.Fired)));
        Assert.Equal([alarm.Id], (await service.GetDueAsync(DateTime.Now)).Select(a => a.Id));
        await service.DeleteAsync(alarm.Id);
        await page.LoadAsync();
        Assert.Empty(page.Alarms);
    }

    [Fact]
    public async Task TheReportsPageSumsTheClosedTimeOfEachProjectsTasks()
    {
        using var h = new AppHarness();
        var (projects, tasks, tracking) = (h.Get<ProjectService>(), h.Get<TaskService>(), h.Get<TimeTrackingService>());
        var work = new Project { Name = "عمل", Color = "#22C55E" };
        await projects.AddAsync(work);
        await projects.AddAsync(new Project { Name = "بيت" });
        foreach (var minutes in new[] { 90, 30 })
        {
            var task = await tasks.AddAsync(new TaskItem { Title = "مهمة", ProjectId = work.Id });
            var entry = await tracking.StartAsync(task.Id);
            // Moving StartedAt back before StopAsync gives closed entries of 90 and 30 minutes,
            // 2:00:00 in all. The entry started again after each stop is still open, and the
            // expected total shows it adds nothing.
            entry.StartedAt = DateTime.Now.AddMinutes(-minutes);
            await tracking.StopAsync(entry.Id);
            await tracking.StartAsync(task.Id);
        }

        var page = new ReportsViewModel(h.Services);
        await page.LoadAsync();
        // The project saved without a Color reports #3B82F6 and a zero total. The project with
        // tasks sums both closed entries.
        Assert.Equal([("بيت", "#3B82F6", "0:00:00"), ("عمل", "#22C55E", "2:00:00")], page.ProjectTimes.Select(r => (r.ProjectName, r.Color, r.Display)));
    }
}
