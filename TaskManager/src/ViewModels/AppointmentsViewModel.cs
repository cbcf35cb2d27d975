/*
 * Keeps an in-memory copy of every appointment from the service and derives two views from it: a
 * 42-cell month grid with per-day counts, and the selected day's appointments ordered by start
 * time. Changing DisplayedMonth rebuilds the grid, which also rebuilds the day list; changing
 * SelectedDate rebuilds only the day list. Add, edit and delete show a dialog on the "RootDialog"
 * host, write through the service, then reload everything. LoadAsync must run before the views
 * show any appointments.
 */
using System.Collections.ObjectModel;
using System.Globalization;
using MaterialDesignThemes.Wpf;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.Views.Dialogs;

namespace TaskManager.ViewModels;

/// <summary>
/// Calendar view representing a single day cell inside the month grid.
/// </summary>
public class CalendarDayCell
{
    public DateTime Date { get; set; }
    public bool IsCurrentMonth { get; set; }
    public bool IsToday { get; set; }
    public int AppointmentCount { get; set; }
}

/// <summary>
/// ViewModel for the interactive Calendar / Agenda screen: a month grid with
/// adding, editing and deleting of appointments.
/// </summary>
public partial class AppointmentsViewModel : ObservableObject
{
    /// <summary>
    /// Culture used only to format the two labels, so month and day names come out in Arabic.
    /// </summary>
    private static readonly CultureInfo ArabicCulture = new("ar-EG");

    private readonly AppointmentService _service;
    public ObservableCollection<Appointment> Appointments { get; } = new();
    public ObservableCollection<CalendarDayCell> CalendarDays { get; } = new();
    public ObservableCollection<Appointment> SelectedDayAppointments { get; } = new();

    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(DisplayedMonthLabel))]
    private DateTime _displayedMonth = new(DateTime.Today.Year, DateTime.Today.Month, 1);

    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(SelectedDateLabel))]
    private DateTime _selectedDate = DateTime.Today;

    public string DisplayedMonthLabel => DisplayedMonth.ToString("MMMM yyyy", ArabicCulture);
    public string SelectedDateLabel => SelectedDate.ToString("dddd d MMMM yyyy", ArabicCulture);

    public AppointmentsViewModel(AppointmentService service) => _service = service;

    /// <summary>
    /// The generated setter calls this only when the value actually differs, so re-assigning the
    /// same month does not rebuild.
    /// </summary>
    partial void OnDisplayedMonthChanged(DateTime value) => RebuildCalendar();

    partial void OnSelectedDateChanged(DateTime value) => RebuildSelectedDay();

    public async Task LoadAsync()
    {
        Appointments.Clear();
        var all = await _service.GetAllAsync();
        foreach (var a in all) Appointments.Add(a);
        // Grid counts and the day list are computed from Appointments, so they are rebuilt only
        // after the collection is refilled.
        RebuildCalendar();
    }

    private void RebuildCalendar()
    {
        CalendarDays.Clear();

        var firstOfMonth = new DateTime(DisplayedMonth.Year, DisplayedMonth.Month, 1);
        // Saturday-first week start (ar-EG week convention). DayOfWeek.Saturday=6.
        var offset = ((int)firstOfMonth.DayOfWeek + 1) % 7;
        var gridStart = firstOfMonth.AddDays(-offset);

        // Six weeks always suffice: the largest offset (6) plus 31 days is 37 cells, within 42.
        for (var i = 0; i < 42; i++) // 6 weeks * 7 days
        {
            var date = gridStart.AddDays(i);
            CalendarDays.Add(new CalendarDayCell
            {
                Date = date,
                IsCurrentMonth = date.Month == DisplayedMonth.Month,
                IsToday = date.Date == DateTime.Today,
                AppointmentCount = Appointments.Count(a => a.StartAt.Date == date.Date),
            });
        }

        RebuildSelectedDay();
    }

    private void RebuildSelectedDay()
    {
        SelectedDayAppointments.Clear();
        foreach (var a in Appointments.Where(x => x.StartAt.Date == SelectedDate.Date).OrderBy(x => x.StartAt))
            SelectedDayAppointments.Add(a);
    }

    [RelayCommand]
    private void PreviousMonth() => DisplayedMonth = DisplayedMonth.AddMonths(-1);

    [RelayCommand]
    private void NextMonth() => DisplayedMonth = DisplayedMonth.AddMonths(1);

    [RelayCommand]
    private void GoToToday()
    {
        // If the month is unchanged, no grid rebuild happens; the SelectedDate change still
        // refreshes the day list.
        DisplayedMonth = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
        SelectedDate = DateTime.Today;
    }

    [RelayCommand]
    private void SelectDay(CalendarDayCell cell) => SelectedDate = cell.Date;

    [RelayCommand]
    private async Task AddAppointmentAsync()
    {
        var dialogVm = new AppointmentEditDialogViewModel("موعد جديد", SelectedDate, null);
        var result = await DialogHost.Show(new AppointmentEditDialog { DataContext = dialogVm }, "RootDialog");
        // Nothing is saved unless the dialog returns true and a non-blank title was entered.
        if (result is not bool ok || !ok || string.IsNullOrWhiteSpace(dialogVm.Title))
            return;

        var appointment = new Appointment();
        dialogVm.ApplyTo(appointment);
        await _service.AddAsync(appointment);
        await LoadAsync();
    }

    [RelayCommand]
    private async Task EditAppointmentAsync(Appointment appointment)
    {
        // The existing instance is handed to the dialog and only modified by ApplyTo after
        // confirmation, so cancelling leaves it untouched.
        var dialogVm = new AppointmentEditDialogViewModel("تعديل الموعد", appointment.StartAt, appointment);
        var result = await DialogHost.Show(new AppointmentEditDialog { DataContext = dialogVm }, "RootDialog");
        if (result is not bool ok || !ok || string.IsNullOrWhiteSpace(dialogVm.Title))
            return;

        dialogVm.ApplyTo(appointment);
        await _service.UpdateAsync(appointment);
        // Reloading refills every collection from the service rather than patching the edited item
        // in place.
        await LoadAsync();
    }

    [RelayCommand]
    private async Task DeleteAppointmentAsync(Appointment appointment)
    {
        var result = await DialogHost.Show(
            new ConfirmDialog($"هل تريد حذف الموعد \"{appointment.Title}\"؟"),
            "RootDialog");
        if (result is not bool ok || !ok) return;

        await _service.DeleteAsync(appointment.Id);
        await LoadAsync();
    }

    /// <summary>
    /// Opens an appointment by its id, moving the calendar to its day.
    /// </summary>
    public async Task OpenAppointmentAsync(int appointmentId)
    {
        // Reloading first makes the id lookup see current data; an unknown id returns without
        // navigating.
        await LoadAsync();
        var appointment = Appointments.FirstOrDefault(a => a.Id == appointmentId);
        if (appointment is null) return;

        // Setting month then date triggers both rebuilds, so the grid and day list already show
        // the appointment's day when the edit dialog opens.
        DisplayedMonth = new DateTime(appointment.StartAt.Year, appointment.StartAt.Month, 1);
        SelectedDate = appointment.StartAt.Date;

        await EditAppointmentAsync(appointment);
    }
}
