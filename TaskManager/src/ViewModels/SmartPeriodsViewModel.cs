/*
 * Recompute narrows the task and sticky-note lists shared by TasksVm to one date window (today,
 * the current week, month or year), then publishes the matching items, their counts, a completion
 * percentage and the unfinished tasks due before the window. It runs on a period selection, on
 * Refresh and on each DataChanged event from TasksVm, rebuilding every bound collection each time.
 */
using System.Collections.ObjectModel;
using System.Globalization;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using TaskManager.Models;

namespace TaskManager.ViewModels;

public partial class SmartPeriodsViewModel : ObservableObject
{
    /// <summary>
    /// Only the Today label is formatted with this culture; the other labels use the current
    /// culture.
    /// </summary>
    private static readonly CultureInfo ArabicCulture = new("ar-EG");

    public TasksViewModel TasksVm { get; }

    [ObservableProperty] private SmartPeriod _selectedPeriod = SmartPeriod.Week;
    [ObservableProperty] private string _periodRangeLabel = string.Empty;
    [ObservableProperty]
    private int _totalCount;

    public bool HasNoItems => TotalCount == 0;
    [ObservableProperty] private int _completedCount;
    [ObservableProperty] private double _progressPercent;
    [ObservableProperty] private int _carriedOverCount;

    public ObservableCollection<object> Items { get; } = new();
    public ObservableCollection<TaskItem> CarriedOverItems { get; } = new();

    public SmartPeriodsViewModel(TasksViewModel tasksVm)
    {
        TasksVm = tasksVm;
        // Recompute is not called here, so the collections stay empty until Refresh, a period
        // selection or a data change.
        TasksVm.DataChanged += Recompute;
    }

    partial void OnTotalCountChanged(int value) => OnPropertyChanged(nameof(HasNoItems));

    public void Refresh() => Recompute();

    [RelayCommand]
    private void SelectPeriod(SmartPeriod period)
    {
        SelectedPeriod = period;
        Recompute();
    }

    /// <summary>
    /// DayOfWeek counts Sunday as 0, so Sunday gives (0+1)%7 = 1, Friday (5) gives 6 and Saturday
    /// (6) gives 0.
    /// </summary>
    private static int DaysSinceWeekStart(DayOfWeek day) =>
        // The week starts on Saturday (Sat=0, Sun=1 ... Fri=6).
        ((int)day + 1) % 7;

    private void Recompute()
    {
        var today = DateTime.Today;
        DateTime? start, end;

        switch (SelectedPeriod)
        {
            case SmartPeriod.Today:
                start = today;
                end = today;
                PeriodRangeLabel = today.ToString("dddd d MMMM yyyy", ArabicCulture);
                break;
            case SmartPeriod.Week:
                // On a Tuesday (DayOfWeek 2) this steps back 3 days to Saturday, and end lands on
                // the following Friday.
                start = today.AddDays(-DaysSinceWeekStart(today.DayOfWeek));
                end = start.Value.AddDays(6);
                PeriodRangeLabel = $"{start:yyyy/MM/dd} - {end:yyyy/MM/dd}";
                break;
            case SmartPeriod.Month:
                start = new DateTime(today.Year, today.Month, 1);
                // One month on from the 1st, minus a day, gives the month's last day, including 28
                // or 29 for February.
                end = start.Value.AddMonths(1).AddDays(-1);
                PeriodRangeLabel = start.Value.ToString("yyyy/MM");
                break;
            default: // Year
                start = new DateTime(today.Year, 1, 1);
                end = new DateTime(today.Year, 12, 31);
                PeriodRangeLabel = today.Year.ToString();
                break;
        }

        var tasks = TasksVm.Tasks;
        var notes = TasksVm.StickyNotes;

        // Both bounds are inclusive and compared on the date part only; items without a due date
        // are left out.
        var periodTasks = tasks.Where(t => t.DueDate.HasValue &&
                                           t.DueDate.Value.Date >= start && t.DueDate.Value.Date <= end).ToList();
        var periodNotes = notes.Where(n => n.DueDate.HasValue &&
                                            n.DueDate.Value.Date >= start && n.DueDate.Value.Date <= end).ToList();

        Items.Clear();
        foreach (var t in periodTasks) Items.Add(t);
        foreach (var n in periodNotes) Items.Add(n);

        TotalCount = periodTasks.Count + periodNotes.Count;
        CompletedCount = periodTasks.Count(t => t.IsCompleted);
        // Progress counts tasks only, while TotalCount also includes notes; 2 done of 3 gives
        // 66.67, shown as 67.
        ProgressPercent = periodTasks.Count == 0
            ? 0
            : Math.Round(CompletedCount * 100.0 / periodTasks.Count, 0);

        CarriedOverItems.Clear();
        // Unfinished tasks due before the window are listed latest-due first.
        foreach (var t in tasks.Where(t => !t.IsCompleted && t.DueDate.HasValue && t.DueDate.Value.Date < start)
                                .OrderByDescending(t => t.DueDate))
            CarriedOverItems.Add(t);
        CarriedOverCount = CarriedOverItems.Count;
    }
}
