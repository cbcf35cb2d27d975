using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using TaskManager.Models;

namespace TaskManager.ViewModels;

/// <summary>
/// The fields of the add/edit appointment dialog. The start time uses the same 12-hour pickers
/// as <see cref="TaskEditDialogViewModel"/>.
/// </summary>
public partial class AppointmentEditDialogViewModel : ObservableObject
{
    /// <summary>One choice of the reminder list; null minutes means no reminder.</summary>
    public sealed record ReminderOption(int? Minutes, string Label);

    [ObservableProperty] private string _title = string.Empty;
    [ObservableProperty] private string? _location;
    [ObservableProperty] private DateTime? _startDate;
    [ObservableProperty] private int _startHour = 9;
    [ObservableProperty] private int _startMinute;
    [ObservableProperty] private string _startPeriod = "ص";
    [ObservableProperty] private string? _notes;
    [ObservableProperty] private string _color;
    [ObservableProperty] private ReminderOption _selectedReminder;
    [ObservableProperty] private ReminderSoundType _reminderSound = ReminderSoundType.Default;

    public string DialogTitle { get; }

    public List<string> ColorPalette { get; } = new()
    {
        "#8B5CF6", "#3B82F6", "#22C55E", "#F59E0B", "#EF4444", "#06B6D4", "#EC4899", "#64748B"
    };

    public List<int> HourOptions { get; } = Enumerable.Range(1, 12).ToList();
    public List<int> MinuteOptions { get; } = Enumerable.Range(0, 60).ToList();
    public List<string> PeriodOptions { get; } = new() { "ص", "م" };
    public List<ReminderSoundType> SoundOptions { get; } = Enum.GetValues<ReminderSoundType>().ToList();

    public ObservableCollection<ReminderOption> ReminderOptions { get; } = new()
    {
        new(null, "بلا تذكير"),
        new(0, "عند بدء الموعد"),
        new(5, "قبل 5 دقائق"),
        new(15, "قبل 15 دقيقة"),
        new(30, "قبل 30 دقيقة"),
        new(60, "قبل ساعة"),
        new(1440, "قبل يوم"),
    };

    /// <summary>
    /// A new appointment starts at 9 ص on <paramref name="date"/> with a 15-minute reminder, the
    /// model's default.
    /// </summary>
    public AppointmentEditDialogViewModel(string dialogTitle, DateTime date, Appointment? existing)
    {
        DialogTitle = dialogTitle;
        _color = ColorPalette[0];
        _startDate = date.Date;
        _selectedReminder = ReminderOptions.First(o => o.Minutes == 15);

        if (existing != null)
        {
            Title = existing.Title;
            Location = existing.Location;
            StartDate = existing.StartAt.Date;
            var hour = existing.StartAt.Hour % 12;
            StartHour = hour == 0 ? 12 : hour;
            StartMinute = existing.StartAt.Minute;
            StartPeriod = existing.StartAt.Hour >= 12 ? "م" : "ص";
            Notes = existing.Notes;
            if (!string.IsNullOrWhiteSpace(existing.Color)) Color = existing.Color;
            ReminderSound = existing.ReminderSound;

            // A stored value missing from the list is added to it, so it survives an edit.
            var reminder = ReminderOptions.FirstOrDefault(o => o.Minutes == existing.ReminderMinutesBefore);
            if (reminder == null)
            {
                reminder = new ReminderOption(existing.ReminderMinutesBefore, $"قبل {existing.ReminderMinutesBefore} دقيقة");
                ReminderOptions.Add(reminder);
            }
            SelectedReminder = reminder;
        }
    }

    [RelayCommand]
    private void SelectColor(string color) => Color = color;

    /// <summary>
    /// Copies the fields onto the appointment. AppointmentService re-arms the reminder when the
    /// start or the reminder changed.
    /// </summary>
    public void ApplyTo(Appointment appointment)
    {
        appointment.Title = Title.Trim();
        appointment.Location = string.IsNullOrWhiteSpace(Location) ? null : Location.Trim();
        // 12 "ص" gives 0, 12 "م" gives 12, and 3 "م" gives 15.
        var hour = StartHour % 12 + (StartPeriod == "م" ? 12 : 0);
        appointment.StartAt = (StartDate ?? appointment.StartAt).Date.AddHours(hour).AddMinutes(StartMinute);
        appointment.Notes = string.IsNullOrWhiteSpace(Notes) ? null : Notes.Trim();
        appointment.Color = Color;
        appointment.ReminderMinutesBefore = SelectedReminder.Minutes;
        appointment.ReminderSound = ReminderSound;
    }
}
