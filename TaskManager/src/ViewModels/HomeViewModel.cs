/*
 * Builds the home page's dashboard figures from the task list held by a shared TasksViewModel and
 * reacts to the dashboard's buttons. Recompute derives every count, the Saturday-to-Friday week
 * window and the weekly percentage from TasksVm.Tasks; it runs on each DataChanged event, on
 * SyncFromTasks, and after the bulk overdue actions. The filter commands set the filter on TasksVm
 * and then raise TasksRequested. The detail commands gather the matching items into a dialog and
 * pass the clicked task or note back to TasksVm's open commands.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MaterialDesignThemes.Wpf;
using TaskManager.Models;
using TaskManager.Views.Dialogs;

namespace TaskManager.ViewModels;

public partial class HomeViewModel : ObservableObject
{
    public TasksViewModel TasksVm { get; }

    public HomeViewModel(TasksViewModel tasksVm)
    {
        TasksVm = tasksVm;
        // Subscribing here keeps every dashboard figure current whenever the shared task data
        // changes.
        TasksVm.DataChanged += Recompute;
    }

    public void SyncFromTasks() => Recompute();

    [ObservableProperty] private int _totalTasks;
    [ObservableProperty] private int _overdueTasks;
    [ObservableProperty] private int _inProgressTasks;
    [ObservableProperty] private int _completedTasks;

    [ObservableProperty] private int _countAll;
    [ObservableProperty] private int _countToday;
    [ObservableProperty] private int _countTomorrow;
    [ObservableProperty] private int _countThisWeek;
    [ObservableProperty] private int _countOverdue;
    [ObservableProperty] private int _countCompleted;

    [ObservableProperty] private double _weeklyProgress;
    [ObservableProperty] private int _weeklyCompletedCount;
    [ObservableProperty] private int _weeklyTotalCount;
    [ObservableProperty] private string _weekRangeLabel = string.Empty;

    /// <summary>
    /// Set only by Recompute, and reused by ShowWeekDetailsAsync so the dialog lists exactly the
    /// tasks counted in the weekly figures.
    /// </summary>
    private DateTime WeekStart { get; set; }
    private DateTime WeekEnd { get; set; }

    /// <summary>Raised when one of this page's filters asks for the task list.</summary>
    public event Action? TasksRequested;

    [RelayCommand]
    private void ApplyFilter(TaskFilter filter)
    {
        // "All" also clears the search and the project filter.
        if (filter == TaskFilter.All) TasksVm.ShowAll();
        else TasksVm.CurrentFilter = filter;
        // Raised after the filter is applied, so a listener that shows the list sees the new
        // filter.
        TasksRequested?.Invoke();
    }

    [RelayCommand]
    private void ViewOverdue() => ApplyFilter(TaskFilter.Overdue);

    [RelayCommand]
    private async Task PostponeOverdueToTomorrowAsync()
    {
        await TasksVm.PostponeOverdueTasksToTomorrowAsync();
        Recompute();
    }

    [RelayCommand]
    private async Task CompleteOverdueAsync()
    {
        // The overdue tasks are copied into a list before their status changes. If there are none,
        // the method returns without recomputing.
        var overdue = TasksVm.Tasks.Where(t => t.IsOverdue).ToList();
        if (overdue.Count == 0) return;
        await TasksVm.ChangeStatusAsync(overdue, TaskState.Completed);
        Recompute();
    }

    private static int DaysSinceWeekStart(DayOfWeek day)
    {
        // DayOfWeek numbers Sunday as 0 and Saturday as 6, so Saturday gives 0 and the week starts
        // on Saturday. For a Wednesday (3) this gives 4, which goes back to the previous Saturday.
        return ((int)day + 1) % 7;
    }

    private void Recompute()
    {
        var all = TasksVm.Tasks;
        var today = DateTime.Today;

        // The total counts sticky notes as well as tasks, while CountAll below counts tasks only.
        TotalTasks = all.Count + TasksVm.StickyNotes.Count;
        OverdueTasks = all.Count(t => t.IsOverdue);
        InProgressTasks = all.Count(t => t.Status == TaskState.InProgress);
        CompletedTasks = all.Count(t => t.IsCompleted);

        CountAll = all.Count;
        CountToday = all.Count(t => t.DueDate.HasValue && t.DueDate.Value.Date == today);
        CountTomorrow = all.Count(t => t.DueDate.HasValue && t.DueDate.Value.Date == today.AddDays(1));
        // This is a rolling seven days starting today, not the Saturday-to-Friday window used for
        // the weekly progress.
        CountThisWeek = all.Count(t => t.DueDate.HasValue && t.DueDate.Value.Date >= today && t.DueDate.Value.Date < today.AddDays(7));
        CountOverdue = OverdueTasks;
        CountCompleted = CompletedTasks;

        WeekStart = today.AddDays(-DaysSinceWeekStart(today.DayOfWeek));
        WeekEnd = WeekStart.AddDays(6);
        WeekRangeLabel = $"{WeekStart:yyyy/MM/dd} - {WeekEnd:yyyy/MM/dd}";

        var weekItems = all.Where(t => t.DueDate.HasValue
            && t.DueDate.Value.Date >= WeekStart
            && t.DueDate.Value.Date <= WeekEnd).ToList();
        WeeklyTotalCount = weekItems.Count;
        WeeklyCompletedCount = weekItems.Count(t => t.IsCompleted);
        // With no tasks due this week, progress is 0 instead of dividing by zero. For 2 of 3 tasks
        // completed, 66.67 rounds to 67.
        WeeklyProgress = WeeklyTotalCount == 0
            ? 0
            : Math.Round(WeeklyCompletedCount * 100.0 / WeeklyTotalCount, 0);
    }

    /// <summary>
    /// Shows the items behind a summary stat (total / completed / inprogress /
    /// overdue) in a detail dialog.
    /// </summary>
    [RelayCommand]
    private async Task ShowStatDetailsAsync(string? category)
    {
        var all = TasksVm.Tasks;
        string title;
        List<object> items;
        // Any category other than these four, including null, opens no dialog.
        switch (category)
        {
            case "total":
                title = "إجمالي المهام والملاحظات";
                items = all.Cast<object>().Concat(TasksVm.StickyNotes.Cast<object>()).ToList();
                break;
            case "completed":
                title = "المهام المكتملة";
                items = all.Where(t => t.IsCompleted).Cast<object>().ToList();
                break;
            case "inprogress":
                title = "المهام قيد التنفيذ";
                items = all.Where(t => t.Status == TaskState.InProgress).Cast<object>().ToList();
                break;
            case "overdue":
                title = "المهام المتأخرة";
                items = all.Where(t => t.IsOverdue).Cast<object>().ToList();
                break;
            default:
                return;
        }

        await OpenDetailsDialogAsync(title, items);
    }

    [RelayCommand]
    private async Task ShowWeekDetailsAsync()
    {
        // Uses the window from the last Recompute, so that method must have run for the range to
        // be meaningful.
        var items = TasksVm.Tasks
            .Where(t => t.DueDate.HasValue
                && t.DueDate.Value.Date >= WeekStart
                && t.DueDate.Value.Date <= WeekEnd)
            .Cast<object>()
            .ToList();

        await OpenDetailsDialogAsync("مهام هذا الأسبوع", items, WeekRangeLabel);
    }

    private async Task OpenDetailsDialogAsync(string title, List<object> items, string? subtitle = null)
    {
        // The dialog is shown in the host named RootDialog. Its result is the item the user
        // picked, if any. Any other result, such as closing without picking, does nothing.
        var result = await DialogHost.Show(new StatDetailsDialog(title, items, subtitle), "RootDialog");
        if (result is TaskItem task && TasksVm.OpenTaskDetailCommand.CanExecute(task))
        {
            TasksVm.OpenTaskDetailCommand.Execute(task);
        }
        else if (result is StickyNote note
            && (TasksVm.OpenStickyNoteCommand?.CanExecute(note) ?? false))
        {
            TasksVm.OpenStickyNoteCommand.Execute(note);
        }
    }
}
