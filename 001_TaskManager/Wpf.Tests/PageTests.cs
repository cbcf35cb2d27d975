using TaskManager.Models;
using TaskManager.Services;
using TaskManager.ViewModels;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>The alarms page's view model, which hold no WPF type, on the services as the app joins them.</summary>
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
}
