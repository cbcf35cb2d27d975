/*
 * Checks the due queries that reminder timers poll and the time tracking the task detail page
 * drives. Each test saves items through AppointmentService, AlarmService or TimeTrackingService
 * around one captured now. It then moves the query time or edits the saved entity to show when an
 * item falls due, stops being due, and comes back. Results are read through the services and,
 * where a stored value matters, through a fresh DbContext.
 */
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>What the reminder timers and the task page's clock ask of AppointmentService, AlarmService and TimeTrackingService.</summary>
public class ScheduleTests
{
    [Fact]
    public async Task AppointmentRemindersFallDueFireAndComeBackWhenSnoozedOrMoved()
    {
        using var h = new AppHarness();
        var service = h.Get<AppointmentService>();
        var now = DateTime.Now;
        // Starting in 10 minutes, with the default lead, this reminder time is 5 minutes ago, so
        // it is due at now. The appointment two hours ahead is not.
        var visit = new Appointment { Title = "طبيب", StartAt = now.AddMinutes(10) };
        await service.AddAsync(visit);
        await service.AddAsync(new Appointment { Title = "لاحق", StartAt = now.AddHours(2) });
        // A null ReminderMinutesBefore keeps this past appointment out of every due list below.
        await service.AddAsync(new Appointment { Title = "بلا تذكير", StartAt = now.AddMinutes(-5), ReminderMinutesBefore = null });
        async Task<IEnumerable<string>> DueAt(DateTime time) => (await service.GetDueAsync(time)).Select(a => a.Title);

        // The default reminder is 15 minutes before the start.
        Assert.Equal(["طبيب"], await DueAt(now));
        await service.MarkReminderFiredAsync(visit.Id);
        Assert.Empty(await DueAt(now));

        // Clearing ReminderFired with SnoozedUntil 5 minutes ahead keeps the reminder quiet until
        // the snooze passes: not due at now, due at now plus 6.
        visit.ReminderFired = false;
        visit.SnoozedUntil = now.AddMinutes(5);
        await service.UpdateAsync(visit);
        Assert.Empty(await DueAt(now));
        Assert.Equal(["طبيب"], await DueAt(now.AddMinutes(6)));

        await service.MarkReminderFiredAsync(visit.Id);
        // An edit that keeps the start time also keeps the fired flag, so the renamed appointment
        // stays quiet.
        visit.Title = "طبيب الأسنان";
        await service.UpdateAsync(visit);
        Assert.Empty(await DueAt(now.AddMinutes(6)));

        // Moving the start brings the reminder back even though it was marked fired.
        visit.StartAt = now.AddMinutes(1);
        await service.UpdateAsync(visit);
        Assert.Equal(["طبيب الأسنان"], await DueAt(now));
    }

    [Fact]
    public async Task AlarmsFallDueOnceAndDailyOnesMoveADay()
    {
        using var h = new AppHarness();
        var service = h.Get<AlarmService>();
        var now = DateTime.Now;
        var once = await service.AddAsync(new Alarm { Title = "مرة", Time = now.AddMinutes(-1) });
        var daily = await service.AddAsync(new Alarm { Title = "يومي", Time = now.AddMinutes(-2), RepeatDaily = true });
        var missed = await service.AddAsync(new Alarm { Title = "فائت", Time = now.AddDays(-3), RepeatDaily = true });
        await service.AddAsync(new Alarm { Title = "معطل", Time = now.AddMinutes(-1), IsEnabled = false });
        await service.AddAsync(new Alarm { Title = "لاحق", Time = now.AddHours(1) });

        // Results are sorted because only membership is checked. The daily alarm three days behind
        // counts, while the disabled and future ones do not.
        Assert.Equal(["فائت", "مرة", "يومي"], (await service.GetDueAsync(now)).Select(a => a.Title).Order());

        await service.MarkFiredAsync(once.Id);
        await service.MarkFiredAsync(daily.Id);
        await service.MarkFiredAsync(missed.Id);

        // After firing, nothing is due, even the missed daily alarm, though one added day would
        // still leave it two days behind.
        Assert.Empty(await service.GetDueAsync(now));
        using (var db = h.FreshDb())
        {
            Assert.True(db.Alarms.Find(once.Id)!.Fired);
            // Firing a daily alarm moves its Time on by one day (now minus 2 minutes, plus a day)
            // and leaves Fired false. The one-time alarm is marked fired instead.
            Assert.Equal((now.AddMinutes(-2).AddDays(1), false), (db.Alarms.Find(daily.Id)!.Time, db.Alarms.Find(daily.Id)!.Fired));
        }

        // A snooze brings back even a one-time alarm that has rung.
        await service.SnoozeAsync(once.Id, 5);
        // The 5-minute snooze counts from about the call, so the alarm is not due 4 minutes on but
        // is 6 minutes on.
        Assert.Empty(await service.GetDueAsync(DateTime.Now.AddMinutes(4)));
        Assert.Equal(["مرة"], (await service.GetDueAsync(DateTime.Now.AddMinutes(6))).Select(a => a.Title));
    }

    [Fact]
    public async Task WorkTimeIsStartedPausedResumedStoppedAndTotalled()
    {
        using var h = new AppHarness();
        var task = await h.Get<TaskService>().AddAsync(new TaskItem { Title = "عمل" });
        var service = h.Get<TimeTrackingService>();

        // Work, pause after 90 s, resume, pause after 30 s more, as TaskDetailViewModel calls it.
        var first = await service.StartAsync(task.Id);
        Assert.Null((await service.GetForTaskAsync(task.Id)).Single().EndedAt);
        // The backdated StartedAt reaches StopAsync's result: the final total of 0:02:00 is these
        // 90 seconds plus the 30 below.
        first.StartedAt = DateTime.Now.AddSeconds(-90);
        await service.StopAsync(first.Id);
        // SavePausedSessionAsync takes the running total, not a delta: 90 after the first stretch,
        // 120 after the second. The single stored row shows the second save replaced the first.
        await service.SavePausedSessionAsync(task.Id, 90);
        Assert.Equal(90, (await service.GetPausedSessionAsync(task.Id))!.AccumulatedSeconds);
        var second = await service.StartAsync(task.Id);
        second.StartedAt = DateTime.Now.AddSeconds(-30);
        await service.StopAsync(second.Id);
        await service.SavePausedSessionAsync(task.Id, 120);
        using (var db = h.FreshDb())
            Assert.Equal(120, db.PausedTimeSessions.Single().AccumulatedSeconds);

        // Stop: the kept seconds go, and the server is told to drop them.
        var paused = (await service.GetPausedSessionAsync(task.Id))!;
        await service.ClearPausedSessionAsync(task.Id);
        // Stopping an entry that is already closed keeps its EndedAt, as the check on entries[1]
        // shows.
        var closedAt = second.EndedAt;
        await service.StopAsync(second.Id);

        var entries = await service.GetForTaskAsync(task.Id);
        Assert.Equal(closedAt, entries[1].EndedAt);
        // FormatDuration writes 120 seconds as 0:02:00, with unpadded hours.
        Assert.Equal("0:02:00", TimeTrackingService.FormatDuration(TimeSpan.FromSeconds(entries.Sum(e => e.Duration!.Value.TotalSeconds))));
        Assert.Null(await service.GetPausedSessionAsync(task.Id));
        using var check = h.FreshDb();
        // Clearing the paused session queues one delete in SyncDeleteOutbox with type
        // paused_session and the SyncUid read before the clear.
        Assert.Equal(("paused_session", paused.SyncUid), (check.SyncDeleteOutbox.Single().EntityType, check.SyncDeleteOutbox.Single().SyncUid));
    }
}
