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
    public const int TasksTab = 1, SubscriptionTab = 10, SettingsTab = 11;

    private readonly IServiceProvider _services;
    private readonly StickyNoteWindowManager _noteWindows;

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
        DataSyncEngine syncEngine, SharedNotesViewModel sharedNotesVm)
    {
        _services = services;
        _noteWindows = noteWindows;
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
        SharedNotesVm = sharedNotesVm;

        TasksVm.TaskDetailRequested += OpenTaskDetail;
        ProfileVm.EditProfileRequested += () => SelectedTabIndex = SettingsTab;
        // Home's counts open the task list with their filter.
        TasksVm.PropertyChanged += (_, e) =>
        {
            if (e.PropertyName == nameof(TasksViewModel.CurrentFilter)) SelectedTabIndex = TasksTab;
        };
        _noteWindows.NoteDeleted += note => StickyNotes.Remove(StickyNotes.FirstOrDefault(n => n.Id == note.Id) ?? note);
        // The renewal screen needs its plans as soon as the lock shows it.
        SubscriptionVm.PropertyChanged += (_, e) =>
        {
            if (e.PropertyName == nameof(SubscriptionViewModel.IsLocked) && SubscriptionVm.IsLocked)
                _ = SubscriptionVm.LoadAsync();
        };
        roomStatus.ActiveRoomChangedExternally += () => Dispatch(ReloadAsync);
        widgets.DataChangedByWidget += () => Dispatch(ReloadAsync);
        TrashService.Restored += _ => Dispatch(ReloadAsync);
        // Notes pulled by a sync pass reach the list here; tasks and projects reload themselves.
        syncEngine.SyncCompleted += () => Dispatch(LoadStickyNotesAsync);
    }

    /// <summary>Loads every page's data once the user is signed in.</summary>
    public async Task LoadAsync()
    {
        await LoadStickyNotesAsync();
        TasksVm.AttachStickyNotes(StickyNotes, _noteWindows, DeleteStickyNoteCommand, MoveStickyNoteCommand);
        await TasksVm.LoadAsync();
        await ProjectsVm.LoadAsync();
        await AppointmentsVm.LoadAsync();
        await TimelineVm.LoadAsync();
        await SharedNotesVm.LoadAsync();
    }

    private async Task ReloadAsync()
    {
        await LoadStickyNotesAsync();
        await TasksVm.ReloadTasksAsync();
        await ProjectsVm.LoadAsync();
        await TimelineVm.LoadAsync();
    }

    private async Task LoadStickyNotesAsync()
    {
        using var scope = _services.CreateScope();
        var notes = await scope.ServiceProvider.GetRequiredService<StickyNoteService>().GetAllAsync();
        StickyNotes.Clear();
        foreach (var note in notes) StickyNotes.Add(note);
    }

    partial void OnSelectedTabIndexChanged(int value)
    {
        if (value == SubscriptionTab) _ = SubscriptionVm.LoadAsync();
    }

    private void OpenTaskDetail(TaskItem task)
    {
        var detail = ActivatorUtilities.CreateInstance<TaskDetailViewModel>(_services, task);
        detail.BackRequested += () => TaskDetail = null;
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
