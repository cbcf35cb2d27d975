/*
 * Backs a task edit dialog. The constructor either copies an existing TaskItem into bindable
 * properties or seeds them from the current time. Bound controls and the commands then change
 * those properties and the SubTasks list, and ApplyTo writes the edited values back onto a
 * TaskItem. Times are held on a 12-hour clock with a period string, "ص" before noon and "م" from
 * noon, so SetDueTime and the reminder branch of the constructor split a DateTime into hour,
 * minute and period, while BuildDueDateTime and ApplyTo join them again. ApplyTo leaves the task's
 * subtasks alone, so the caller must read SubTasks itself.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using TaskManager.Models;

namespace TaskManager.ViewModels;

public partial class TaskEditDialogViewModel : ObservableObject
{
    [ObservableProperty] private string _title = string.Empty;
    [ObservableProperty] private string? _description;
    [ObservableProperty] private DateTime? _dueDate;
    [ObservableProperty] private int _dueHour = 9;
    [ObservableProperty] private int _dueMinute;
    [ObservableProperty] private string _duePeriod = "ص";
    [ObservableProperty] private TaskPriority _priority = TaskPriority.Medium;
    [ObservableProperty] private string? _tags;
    [ObservableProperty] private string? _linkUrl;
    [ObservableProperty] private string? _linkLabel;
    /// <summary>
    /// Has no initializer; the constructor sets it to the first palette entry before anything else
    /// runs.
    /// </summary>
    [ObservableProperty] private string _linkColor;
    [ObservableProperty] private RecurrenceType _recurrence = RecurrenceType.None;
    [ObservableProperty] private bool _hasReminder;
    [ObservableProperty] private DateTime? _reminderDate;
    [ObservableProperty] private int _reminderHour = 9;
    [ObservableProperty] private int _reminderMinute;
    [ObservableProperty] private string _reminderPeriod = "ص";
    [ObservableProperty] private ReminderSoundType _reminderSound = ReminderSoundType.Default;
    [ObservableProperty] private Project? _selectedProject;
    [ObservableProperty] private Folder? _selectedFolder;
    [ObservableProperty] private TaskState _status = TaskState.NotStarted;

    public string DialogTitle { get; }
    public ObservableCollection<Project> Projects { get; }
    public ObservableCollection<Folder> Folders { get; }
    public List<string> LinkColorPalette { get; } = new()
    {
        "#2563EB", "#22C55E", "#F59E0B", "#EF4444", "#8B5CF6", "#06B6D4", "#EC4899", "#64748B"
    };

    public List<int> HourOptions { get; } = Enumerable.Range(1, 12).ToList();
    public List<int> MinuteOptions { get; } = Enumerable.Range(0, 60).ToList();
    public List<string> PeriodOptions { get; } = new() { "ص", "م" };
    public List<ReminderSoundType> SoundOptions { get; } = System.Enum.GetValues<ReminderSoundType>().ToList();
    public ObservableCollection<SubTaskEditItem> SubTasks { get; } = new();
    [ObservableProperty] private string _newSubTaskTitle = string.Empty;

    public List<TaskPriority> PriorityOptions { get; } = System.Enum.GetValues<TaskPriority>().ToList();
    public List<RecurrenceType> RecurrenceOptions { get; } = System.Enum.GetValues<RecurrenceType>().ToList();
    public List<TaskState> StatusOptions { get; } = System.Enum.GetValues<TaskState>().ToList();

    public TaskEditDialogViewModel(string dialogTitle, IEnumerable<Project> projects, IEnumerable<Folder> folders, TaskItem? existing = null)
    {
        DialogTitle = dialogTitle;
        Projects = new ObservableCollection<Project>(projects);
        Folders = new ObservableCollection<Folder>(folders);
        // Assigns the backing field directly, so no change notification is raised here; an
        // existing task's non-blank colour replaces it below.
        _linkColor = LinkColorPalette[0];

        if (existing != null)
        {
            Title = existing.Title;
            Description = existing.Description;
            DueDate = existing.DueDate;
            // When the task has no due date, DueDate stays null but the time pickers still show
            // the current time, so they are filled if the user picks a date later.
            SetDueTime(existing.DueDate ?? DateTime.Now);
            Priority = existing.Priority;
            Tags = existing.Tags;
            LinkUrl = existing.LinkUrl;
            LinkLabel = existing.LinkLabel;
            if (!string.IsNullOrWhiteSpace(existing.LinkColor)) LinkColor = existing.LinkColor;
            Recurrence = existing.Recurrence;
            Status = existing.Status;
            ReminderSound = existing.ReminderSound;

            if (existing.ReminderAt.HasValue)
            {
                HasReminder = true;
                ReminderDate = existing.ReminderAt.Value.Date;
                // Converts 24-hour to 12-hour: hour 0 becomes 12 "ص", 13 becomes 1 "م", and 12
                // stays 12 "م".
                var hour = existing.ReminderAt.Value.Hour % 12;
                ReminderHour = hour == 0 ? 12 : hour;
                ReminderMinute = existing.ReminderAt.Value.Minute;
                ReminderPeriod = existing.ReminderAt.Value.Hour >= 12 ? "م" : "ص";
            }
            else
            {
                // With no stored reminder, the reminder date starts at the due date or today while
                // HasReminder stays false.
                ReminderDate = existing.DueDate ?? DateTime.Today;
            }

            // If no listed project or folder has a matching Id, the selection is null, and ApplyTo
            // would then clear the task's project or folder.
            SelectedProject = Projects.FirstOrDefault(p => p.Id == existing.ProjectId);
            SelectedFolder = Folders.FirstOrDefault(f => f.Id == existing.FolderId);
            foreach (var sub in existing.SubTasks)
            {
                // Loaded subtasks keep their stored Id, unlike new ones added by AddSubTask, which
                // get Id 0.
                SubTasks.Add(new SubTaskEditItem(sub.Id, sub.Title, sub.IsCompleted));
            }
        }
        else
        {
            var now = DateTime.Now;
            DueDate = now.Date;
            SetDueTime(now);
            ReminderDate = now.Date;
        }
    }

    [RelayCommand]
    private void AddSubTask()
    {
        // Blank or whitespace-only titles are ignored; otherwise the trimmed title is added as not
        // completed and the input is cleared for the next entry.
        if (string.IsNullOrWhiteSpace(NewSubTaskTitle)) return;
        SubTasks.Add(new SubTaskEditItem(0, NewSubTaskTitle.Trim(), false));
        NewSubTaskTitle = string.Empty;
    }

    [RelayCommand]
    private void RemoveSubTask(SubTaskEditItem item) => SubTasks.Remove(item);

    [RelayCommand]
    private void SelectLinkColor(string color) => LinkColor = color;

    /// <summary>
    /// Blank text fields are stored as null and non-blank ones trimmed; Title is only trimmed, so
    /// an empty title is written as an empty string.
    /// </summary>
    public void ApplyTo(TaskItem task)
    {
        task.Title = Title.Trim();
        task.Description = string.IsNullOrWhiteSpace(Description) ? null : Description.Trim();
        task.DueDate = BuildDueDateTime();
        task.Priority = Priority;
        task.Tags = string.IsNullOrWhiteSpace(Tags) ? null : Tags.Trim();
        task.LinkUrl = string.IsNullOrWhiteSpace(LinkUrl) ? null : LinkUrl.Trim();
        task.LinkLabel = string.IsNullOrWhiteSpace(LinkLabel) ? null : LinkLabel.Trim();
        // The colour is kept only when a non-blank URL exists, so a label without a URL gets a
        // null colour.
        task.LinkColor = string.IsNullOrWhiteSpace(LinkUrl) ? null : LinkColor;
        task.Recurrence = Recurrence;
        if (HasReminder && ReminderDate.HasValue)
        {
            // Back to 24-hour: 12 % 12 is 0, so 12 "ص" gives midnight and 12 "م" gives 12; 3 "م"
            // gives 15.
            var hour = ReminderHour % 12 + (ReminderPeriod == "م" ? 12 : 0);
            task.ReminderAt = ReminderDate.Value.Date.AddHours(hour).AddMinutes(ReminderMinute);
        }
        else
        {
            task.ReminderAt = null;
        }
        // Reset on every apply, so an edited reminder can fire again even if its time is
        // unchanged.
        task.ReminderFired = false;
        task.ReminderSound = ReminderSound;
        // Both the Id and the navigation property are set, so they stay consistent, including both
        // being null.
        task.ProjectId = SelectedProject?.Id;
        task.Project = SelectedProject;
        task.FolderId = SelectedFolder?.Id;
        task.Folder = SelectedFolder;
        task.Status = Status;
    }

    private void SetDueTime(DateTime dateTime)
    {
        var hour = dateTime.Hour % 12;
        DueHour = hour == 0 ? 12 : hour;
        DueMinute = dateTime.Minute;
        DuePeriod = dateTime.Hour >= 12 ? "م" : "ص";
    }

    private DateTime? BuildDueDateTime()
    {
        // Without a due date the time pickers are ignored and the task's due date is cleared.
        if (!DueDate.HasValue) return null;
        var hour = DueHour % 12 + (DuePeriod == "م" ? 12 : 0);
        return DueDate.Value.Date.AddHours(hour).AddMinutes(DueMinute);
    }
}
