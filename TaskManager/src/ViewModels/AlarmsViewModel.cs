using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MaterialDesignThemes.Wpf;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.Views.Dialogs;

namespace TaskManager.ViewModels;

/// <summary>
/// The alarms page: the user's alarms, and one form that adds a new alarm or edits the one picked
/// from the list. Each action takes a context of its own, as the reminder poll that rings them does.
/// </summary>
public partial class AlarmsViewModel : ObservableObject
{
    private readonly IServiceProvider _services;

    public ObservableCollection<Alarm> Alarms { get; } = new();
    public List<ReminderSoundType> SoundOptions { get; } = Enum.GetValues<ReminderSoundType>().ToList();

    /// <summary>The form: a new alarm (Id 0) or a copy of the one being edited.</summary>
    [ObservableProperty] private Alarm _draft = new();

    public AlarmsViewModel(IServiceProvider services) => _services = services;

    public async Task LoadAsync()
    {
        using var scope = _services.CreateScope();
        var alarms = await scope.ServiceProvider.GetRequiredService<AlarmService>().GetAllAsync();
        Alarms.Clear();
        foreach (var alarm in alarms) Alarms.Add(alarm);
    }

    [RelayCommand]
    private void NewAlarm() => Draft = new Alarm();

    [RelayCommand]
    private void EditAlarm(Alarm alarm) => Draft = new Alarm
    {
        Id = alarm.Id, Title = alarm.Title, Time = alarm.Time, RepeatDaily = alarm.RepeatDaily, IsEnabled = alarm.IsEnabled, Sound = alarm.Sound
    };

    /// <summary>Adds the form's alarm or saves it over the edited one, which then rings at its time even if it has rung.</summary>
    [RelayCommand]
    private async Task SaveAlarmAsync()
    {
        using (var scope = _services.CreateScope())
        {
            var service = scope.ServiceProvider.GetRequiredService<AlarmService>();
            if (Draft.Id == 0) await service.AddAsync(Draft);
            else if ((await service.GetAllAsync()).FirstOrDefault(a => a.Id == Draft.Id) is { } alarm)
            {
                (alarm.Title, alarm.Time, alarm.RepeatDaily, alarm.IsEnabled, alarm.Sound, alarm.Fired) =
                    (Draft.Title, Draft.Time, Draft.RepeatDaily, Draft.IsEnabled, Draft.Sound, false);
                await service.UpdateAsync(alarm);
            }
        }
        Draft = new Alarm();
        await LoadAsync();
    }

    [RelayCommand]
    private async Task DeleteAlarmAsync(Alarm alarm)
    {
        var confirmed = await DialogHost.Show(new ConfirmDialog("هل تريد حذف المنبه \"" + alarm.Title + "\"؟"), "RootDialog");
        if (confirmed is not true) return;
        using (var scope = _services.CreateScope())
            await scope.ServiceProvider.GetRequiredService<AlarmService>().DeleteAsync(alarm.Id);
        await LoadAsync();
    }
}
