using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MaterialDesignThemes.Wpf;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.Views.Dialogs;

namespace TaskManager.ViewModels;

public partial class SubTaskEditItem : ObservableObject
{
    public int Id { get; }

    [ObservableProperty]
    private string _title;

    [ObservableProperty]
    private bool _isCompleted;

    public SubTaskEditItem(int id, string title, bool isCompleted)
    {
        Id = id;
        // Assigns the backing fields directly, so construction raises no property-change
        // notifications.
        _title = title;
        _isCompleted = isCompleted;
    }
}

public class TaskCalendarDayCell
{
    public DateTime Date { get; init; }

    public bool IsCurrentMonth { get; init; }

    public bool IsToday { get; init; }

    public int TaskCount { get; init; }

    public int Day => Date.Day;
}

public class TaskTimelineGroup
{
    public DateTime? Date { get; init; }

    public string DateLabel { get; init; } = string.Empty;

    public List<TaskItem> Items { get; init; } = new();

    public bool IsToday { get; init; }

    public bool IsPast { get; init; }
}

public class KanbanColumnView
{
    public TaskState Status { get; init; }

    /// <summary>
    /// Unlike the other members this is settable, but the class raises no change notifications, so
    /// later edits won't refresh existing bindings.
    /// </summary>
    public string Title { get; set; } = string.Empty;

    public string ColorHex { get; init; } = "#94A3B8";

    public ObservableCollection<TaskItem> Tasks { get; init; } = new();
}

/// <summary>
/// The shell: it owns the sticky-note list that the task views share, loads the pages after
/// sign-in, opens the task detail page, and reloads when another part of the app changed data.
/// </summary>
public partial class MainViewModel : ObservableObject
{
    /// <summary>Tab order of MainWindow's TabControl.</summary>
    public const int TasksTab = 1, ProjectsTab = 2, AppointmentsTab = 5, ReportsTab = 7, SubscriptionTab = 10, SettingsTab = 11;

    private readonly IServiceProvider _services;
    private readonly StickyNoteWindowManager _noteWindows;
    private readonly TaskWidgetWindowManager _widgets;
    private bool _pinLocked;

    public TasksViewModel TasksVm { get; }
    public HomeViewModel HomeVm { get; }
    public SmartPeriodsViewModel SmartPeriodsVm { get; }
    public ProjectsViewModel ProjectsVm { get; }
    public AppointmentsViewModel AppointmentsVm { get; }
    public TimelineViewModel TimelineVm { get; }
    public SubscriptionViewModel SubscriptionVm { get; }
    public ProfileViewModel ProfileVm { get; }
    public SettingsViewModel SettingsVm { get; }
    public AboutViewModel AboutVm { get; }
    public TrashViewModel TrashVm { get; }
    public AlarmsViewModel AlarmsVm { get; }
    public ReportsViewModel ReportsVm { get; }
    public SharedNotesViewModel SharedNotesVm { get; }

    public ObservableCollection<StickyNote> StickyNotes { get; } = new();

    [ObservableProperty] private int _selectedTabIndex;

    /// <summary>The open task detail page; null while the tabs show.</summary>
    [ObservableProperty] private TaskDetailViewModel? _taskDetail;

    public MainViewModel(IServiceProvider services, StickyNoteWindowManager noteWindows,
        TasksViewModel tasksVm, HomeViewModel homeVm, SmartPeriodsViewModel smartPeriodsVm,
        ProjectsViewModel projectsVm, AppointmentsViewModel appointmentsVm, TimelineViewModel timelineVm,
        SubscriptionViewModel subscriptionVm, ProfileViewModel profileVm, SettingsViewModel settingsVm,
        AboutViewModel aboutVm, RoomMembershipService roomStatus, TaskWidgetWindowManager widgets,
        DataSyncEngine syncEngine,
        TrashViewModel trashVm, AlarmsViewModel alarmsVm, ReportsViewModel reportsVm, SharedNotesViewModel sharedNotesVm)
    {
        _services = services;
        _noteWindows = noteWindows;
        _widgets = widgets;
        TasksVm = tasksVm;
        HomeVm = homeVm;
        SmartPeriodsVm = smartPeriodsVm;
        ProjectsVm = projectsVm;
        AppointmentsVm = appointmentsVm;
        TimelineVm = timelineVm;
        SubscriptionVm = subscriptionVm;
        ProfileVm = profileVm;
        SettingsVm = settingsVm;
        AboutVm = aboutVm;
        TrashVm = trashVm;
        AlarmsVm = alarmsVm;
        ReportsVm = reportsVm;
        SharedNotesVm = sharedNotesVm;

        TasksVm.TaskDetailRequested += OpenTaskDetail;
        // A change in the task list refreshes the trash's count and the reports.
        TasksVm.DataChanged += () => { _ = TrashVm.LoadAsync(); _ = ReportsVm.LoadAsync(); };
        ProfileVm.EditProfileRequested += () => SelectedTabIndex = SettingsTab;
        // Home's counts open the task list with their filter.
        HomeVm.TasksRequested += () => SelectedTabIndex = TasksTab;
        // A project's "show tasks" opens the task list with that project's filter on, which
        // ShowAll (Home's "all") clears again.
        ProjectsVm.ProjectTasksRequested += id =>
        {
            SelectedTabIndex = TasksTab;
            TasksVm.ProjectFilter = TasksVm.Projects.FirstOrDefault(p => p.Id == id) ?? ProjectsVm.Projects.First(p => p.Project.Id == id).Project;
        };
        // The projects' task counts and the timeline follow the task list, as Home and Smart
        // Periods do.
        TasksVm.DataChanged += ReloadTaskPages;
        _noteWindows.NoteDeleted += note => StickyNotes.Remove(StickyNotes.FirstOrDefault(n => n.Id == note.Id) ?? note);
        // The renewal screen needs its plans as soon as the lock shows it.
        SubscriptionVm.PropertyChanged += (_, e) =>
        {
            if (e.PropertyName != nameof(SubscriptionViewModel.IsLocked)) return;
            ApplyLocks();
            if (SubscriptionVm.IsLocked) _ = SubscriptionVm.LoadAsync();
        };
        roomStatus.ActiveRoomChangedExternally += () => Dispatch(ReloadAsync);
        widgets.DataChangedByWidget += () => Dispatch(ReloadAsync);
        // A widget's own close button deletes it, so Settings' widget list drops it.
        widgets.WidgetRemovedByUser += id => SettingsVm.Widgets.Remove(SettingsVm.Widgets.First(w => w.Id == id));
        TrashService.Restored += _ => Dispatch(ReloadAsync);
        // Notes pulled by a sync pass reach the list and their open windows here; tasks and
        // projects reload themselves.
        syncEngine.SyncCompleted += () => Dispatch(LoadSyncedStickyNotesAsync);
    }

    /// <summary>Loads every page's data once the user is signed in.</summary>
    public async Task LoadAsync()
    {
        // A lock found at sign-in came on before the handler above was added.
        if (SubscriptionVm.IsLocked) _ = SubscriptionVm.LoadAsync();
        await LoadStickyNotesAsync();
        TasksVm.AttachStickyNotes(StickyNotes, _noteWindows, DeleteStickyNoteCommand, MoveStickyNoteCommand);
        await TasksVm.LoadAsync();
        await AppointmentsVm.LoadAsync();
        await SharedNotesVm.LoadAsync();
    }

    /// <summary>
    /// The widgets show only while neither the subscription nor the PIN locks the app; a lock
    /// closes them with the note windows.
    /// </summary>
    public void ApplyLocks()
    {
        if (SubscriptionVm.IsLocked || _pinLocked)
        {
            _widgets.CloseAll();
            _noteWindows.CloseAll();
        }
        else _widgets.RestoreAll();
    }

    /// <summary>Set by MainWindow when its PIN lock shows and when the PIN is entered.</summary>
    public void SetPinLocked(bool locked)
    {
        _pinLocked = locked;
        ApplyLocks();
    }

    private async Task ReloadAsync()
    {
        await LoadStickyNotesAsync();
        // A full load: it clears the shared context, whose tasks another context has changed.
        await TasksVm.LoadAsync();
    }

    private bool _reloadingTaskPages, _taskPagesStale;

    /// <summary>One reload at a time, so that two don't fill the project list together; a change
    /// during a reload brings one more.</summary>
    private async void ReloadTaskPages()
    {
        _taskPagesStale = true;
        if (_reloadingTaskPages) return;
        _reloadingTaskPages = true;
        try
        {
            while (_taskPagesStale)
            {
                _taskPagesStale = false;
                await ProjectsVm.LoadAsync();
                await TimelineVm.LoadAsync();
            }
        }
        finally
        {
            _reloadingTaskPages = false;
        }
    }

    private async Task LoadStickyNotesAsync()
    {
        using var scope = _services.CreateScope();
        var notes = await scope.ServiceProvider.GetRequiredService<StickyNoteService>().GetAllAsync();
        StickyNotes.Clear();
        foreach (var note in notes) StickyNotes.Add(note);
    }

    private async Task LoadSyncedStickyNotesAsync()
    {
        // What a note window shows of its note.
        static object Shown(StickyNote n) =>
            (n.Title, n.Content, n.ContentRichXaml, n.Color, n.DueDate, n.FolderId, n.ProjectId, n.LinkUrl, n.LinkLabel, n.LinkColor);
        var before = StickyNotes.ToDictionary(n => n.Id, Shown);
        await LoadStickyNotesAsync();
        foreach (var note in StickyNotes.Where(n => before.TryGetValue(n.Id, out var shown) && !shown.Equals(Shown(n))))
            _noteWindows.RefreshOpenNote(note);
    }

    partial void OnSelectedTabIndexChanged(int value)
    {
        if (value == SubscriptionTab) _ = SubscriptionVm.LoadAsync();
        // Other pages delete to the trash too, and the reminder poll moves the alarms it rings.
        _ = TrashVm.LoadAsync();
        _ = AlarmsVm.LoadAsync();
        // Time tracked and statuses set on the task detail page raise no DataChanged.
        if (value == ProjectsTab) ReloadTaskPages();
        if (value == ReportsTab) _ = ReportsVm.LoadAsync();
    }

    /// <summary>Opens an appointment on its tab, for the appointment reminder.</summary>
    public Task OpenAppointmentAsync(int appointmentId)
    {
        TaskDetail = null;
        SelectedTabIndex = AppointmentsTab;
        return AppointmentsVm.OpenAppointmentAsync(appointmentId);
    }

    private void OpenTaskDetail(TaskItem task)
    {
        var detail = ActivatorUtilities.CreateInstance<TaskDetailViewModel>(_services, task);
        detail.BackRequested += () => TaskDetail = null;
        detail.RenameRequested += title => TasksVm.RenameTaskAsync(task, title);
        TaskDetail = detail;
        _ = detail.LoadEntriesAsync();
    }

    [RelayCommand]
    private async Task DeleteStickyNoteAsync(StickyNote note)
    {
        var confirmed = await DialogHost.Show(new ConfirmDialog("هل تريد حذف الملاحظة \"" + note.Title + "\"؟"), "RootDialog");
        if (confirmed is not true) return;
        _noteWindows.CloseWindow(note.Id);
        using var scope = _services.CreateScope();
        await scope.ServiceProvider.GetRequiredService<StickyNoteService>().DeleteAsync(note.Id);
        StickyNotes.Remove(note);
    }

    /// <summary>The Notes page's "new note": what a note window's "+" does, in the folder open in the task list.</summary>
    [RelayCommand]
    private async Task AddStickyNoteAsync()
    {
        using var scope = _services.CreateScope();
        var offset = _noteWindows.OpenWindowCount % 8 * 28;
        var note = await scope.ServiceProvider.GetRequiredService<StickyNoteService>()
            .AddAsync("#FDE68A", 120 + offset, 120 + offset, folderId: TasksVm.OpenedFolder?.Id);
        StickyNotes.Add(note);
        _noteWindows.OpenOrFocus(note);
    }

    [RelayCommand]
    private async Task MoveStickyNoteAsync(StickyNote note)
    {
        var picked = await DialogHost.Show(new ContainerPickerDialog("نقل الملاحظة", "اختر المجلد الذي تنتقل إليه الملاحظة", "نقل",
            TasksVm.Folders, showRootOption: true, rootDisplay: "بلا مجلد", preselected: note.Folder), "RootDialog");
        if (ReferenceEquals(picked, ContainerPickerDialog.RootContainer)) note.FolderId = null;
        else if (picked is Folder folder) note.FolderId = folder.Id;
        else return;
        note.Folder = null;
        using var scope = _services.CreateScope();
        await scope.ServiceProvider.GetRequiredService<StickyNoteService>().UpdateAsync(note);
        TasksVm.RefreshCombinedRows();
    }

    /// <summary>The events above fire on pool threads; the reloads touch bound lists.</summary>
    private static void Dispatch(Func<Task> reload) =>
        System.Windows.Application.Current?.Dispatcher.InvokeAsync(reload);
}
