using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MaterialDesignThemes.Wpf;
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.Views.Dialogs;

namespace TaskManager.ViewModels;

public partial class TasksViewModel : ObservableObject
{
    private readonly TaskService _taskService;
    private readonly ProjectService _projectService;
    private readonly FolderService _folderService;
    private readonly FolderFileService _fileService;
    private readonly GroupSyncService _groupSyncService;
    private readonly SharedNotesConfigService _syncConfigService;
    private readonly KanbanSettingsService _kanbanSettingsService;
    private readonly UserSession _session;
    private readonly StickyNoteService _stickyNoteService;
    // Polls for changes made on other devices. Started/stopped by LoadAsync.
    private readonly System.Windows.Threading.DispatcherTimer _syncPollTimer;

    // Assigned by the shell (see AttachStickyNotes) since the manager belongs to the main window.
    private StickyNoteWindowManager? _stickyNoteWindowManager;

    [ObservableProperty]
    private TaskFilter _currentFilter;

    [ObservableProperty]
    private TaskSortOption _currentSort;

    [ObservableProperty]
    private Project? _projectFilter;

    [ObservableProperty]
    private bool _hideNotes;

    [ObservableProperty]
    private bool _hasNoVisibleTasks;

    [ObservableProperty]
    private Folder? _openedFolder;

    [ObservableProperty]
    private TaskViewMode _currentViewMode;

    [ObservableProperty]
    private bool _isQuickAdding;

    private static readonly CultureInfo ArabicCulture = new("ar-EG");

    // Identity, sync and navigation properties that a duplicated task must not inherit.
    private static readonly HashSet<string> NotCopiedTaskProperties = new()
    {
        "Id", "SyncUid", "SyncEverSynced", "LinkedFilePath", "RemoteId", "OwnerName", "LastEditedBy", "LastEditedAt", "Project", "Folder", "SubTasks", "ReminderFired"
    };

    public TasksViewModel(TaskService taskService, ProjectService projectService, FolderService folderService, FolderFileService fileService, GroupSyncService groupSyncService, SharedNotesConfigService syncConfigService, KanbanSettingsService kanbanSettingsService, UserSession session, StickyNoteService stickyNoteService, DataSyncEngine syncEngine, RoomMembershipService roomStatus)
    {
        _taskService = taskService;
        _projectService = projectService;
        _kanbanSettingsService = kanbanSettingsService;
        _folderService = folderService;
        _fileService = fileService;
        _groupSyncService = groupSyncService;
        _syncConfigService = syncConfigService;
        RoomStatus = roomStatus;
        _session = session;
        _stickyNoteService = stickyNoteService;
        _syncPollTimer = new System.Windows.Threading.DispatcherTimer { Interval = TimeSpan.FromSeconds(15) };
        // DispatcherTimer ticks on the UI thread, so the merge can change Tasks directly. The poll
        // repeats every 15 seconds while LoadAsync keeps the timer running.
        _syncPollTimer.Tick += async (_, _) => await MergeRemoteTasksAsync();

        // SyncCompleted may be raised on another thread, so the reload is marshalled to the
        // dispatcher. Invoke returns once LoadAsync reaches its first await, and the rest of the
        // reload runs on the UI thread. During shutdown, when Application.Current is null, the
        // reload is skipped.
        syncEngine.SyncCompleted += () => System.Windows.Application.Current?.Dispatcher.Invoke(() => LoadAsync());
        RebuildKanbanColumns();
    }

    public RoomMembershipService RoomStatus { get; }

    // Raised after data changes that should refresh related views (e.g. charts).
    public event Action? DataChanged;

    // Raised at the end of every view refresh so dependent views can redraw too.
    public event Action? ViewRefreshed;

    // Asks the shell to show the task detail page (subtasks, comments). The page calls back
    // through RenameTaskAsync and SaveTaskContentSummaryAsync below.
    public event Action<TaskManager.Models.TaskItem>? TaskDetailRequested;

    public ObservableCollection<TaskItem> Tasks { get; } = new();
    public ObservableCollection<Project> Projects { get; } = new();

    // ---- File Explorer: structure + sticky notes ----
    public ObservableCollection<Folder> Folders { get; } = new();

    // ---- File link items: the files themselves ----
    public ObservableCollection<FolderFile> Files { get; } = new();
    /// <summary>
    /// Holds FolderRow items first, then TaskItem and StickyNote rows.
    /// </summary>
    public ObservableCollection<object> CombinedRows { get; } = new();

    // When set, bulk operations can skip the per-item refreshes and refresh once at the end.
    public bool SuppressRefresh { get; set; }
    public IRelayCommand<TaskManager.Models.StickyNote>? DeleteStickyNoteCommand { get; private set; }
    public IRelayCommand<TaskManager.Models.StickyNote>? MoveStickyNoteCommand { get; private set; }

    // Called by the shell once the main window exists: the note list is owned by the shell (it is
    // also the site for editing a note), so the manager needs it — plus the commands its windows
    // use — handed over after the window has been constructed.
    public void AttachStickyNotes(ObservableCollection<StickyNote> notes, StickyNoteWindowManager windowManager,
        IRelayCommand<TaskManager.Models.StickyNote> deleteStickyNoteCommand,
        IRelayCommand<TaskManager.Models.StickyNote> moveStickyNoteCommand)
    {
        // The shell's collection replaces the empty placeholder, and each change to it refreshes
        // every view.
        StickyNotes = notes;
        _stickyNoteWindowManager = windowManager;
        DeleteStickyNoteCommand = deleteStickyNoteCommand;
        MoveStickyNoteCommand = moveStickyNoteCommand;

        StickyNotes.CollectionChanged += (_, _) => RefreshView();
        // StickyNotes and both commands have private setters that raise no notification, so
        // bindings are told here.
        OnPropertyChanged(nameof(StickyNotes));
        OnPropertyChanged(nameof(DeleteStickyNoteCommand));
        OnPropertyChanged(nameof(MoveStickyNoteCommand));
        RefreshView();
    }

    [RelayCommand]
    private void OpenStickyNote(StickyNote? note)
    {
        _stickyNoteWindowManager?.OpenOrFocus(note);
    }

    /// <summary>
    /// An empty placeholder keeps the filters and counts working before AttachStickyNotes runs.
    /// </summary>
    public ObservableCollection<StickyNote> StickyNotes { get; private set; } = new();

    [ObservableProperty]
    private string _searchText = string.Empty;

    [ObservableProperty]
    private DateTime? _specificDateFilter = DateTime.Today;

    public ObservableCollection<BreadcrumbItem> Breadcrumbs { get; } = new();

    public List<TaskFilter> FilterOptions { get; } = Enum.GetValues<TaskFilter>().ToList();
    public List<TaskSortOption> SortOptions { get; } = Enum.GetValues<TaskSortOption>().ToList();
    public List<TaskViewMode> ViewModeOptions { get; } = Enum.GetValues<TaskViewMode>().ToList();

    public ObservableCollection<TaskItem> KanbanNotStarted { get; } = new();
    public ObservableCollection<TaskItem> KanbanInProgress { get; } = new();
    public ObservableCollection<TaskItem> KanbanCompleted { get; } = new();
    public ObservableCollection<KanbanColumnView> KanbanColumns { get; } = new();

    public ObservableCollection<TaskCalendarDayCell> CalendarDays { get; } = new();
    public ObservableCollection<TaskItem> CalendarSelectedDayTasks { get; } = new();

    [ObservableProperty]
    private DateTime _calendarDisplayedMonth = new(DateTime.Today.Year, DateTime.Today.Month, 1);

    [ObservableProperty]
    private DateTime _calendarSelectedDate = DateTime.Today;

    public ObservableCollection<TaskTimelineGroup> TimelineGroups { get; } = new();
    public ObservableCollection<TaskItem> TodayTasks { get; } = new();
    public ObservableCollection<TaskItem> TodayOverdueTasks { get; } = new();

    [ObservableProperty]
    private string _quickAddTitle = string.Empty;

    public string CalendarDisplayedMonthLabel => CalendarDisplayedMonth.ToString("MMMM yyyy", ArabicCulture);

    public string CalendarSelectedDateLabel => CalendarSelectedDate.ToString("dddd d MMMM yyyy", ArabicCulture);

    /// <summary>
    /// The same name is used when pushing and when deciding ownership in MergeRemoteTasksAsync, so
    /// it must stay consistent for both.
    /// </summary>
    private string OwnName => _session.CurrentUser?.Name ?? "مستخدم";

    public string CurrentUserName => OwnName;

    [RelayCommand]
    private void OpenFolder(Folder? folder)
    {
        OpenedFolder = folder;
    }

    [RelayCommand]
    private void NavigateToFolder(Folder? folder)
    {
        // `null` means the root ("الرئيسية"); setting OpenedFolder triggers RefreshView, which
        // rebuilds the breadcrumbs and filters rows to the root level.
        OpenedFolder = folder;
    }

    private void RebuildBreadcrumbs()
    {
        Breadcrumbs.Clear();
        foreach (var crumb in BreadcrumbItem.Build(Folders, OpenedFolder))
            Breadcrumbs.Add(crumb);
    }

    // Whether the user is looking at a slice of the list (by project, search, or a filter) rather
    // than at everything. In a slice, rows aren't shown level by level: a folder belongs to no one
    // project, so it can't honestly be listed under "project X". OpenedFolder persists through this
    // change, so explicit folder navigation still works.
    private bool HasActiveListFilter => ProjectFilter != null
        || CurrentFilter != TaskFilter.All
        || !string.IsNullOrWhiteSpace(SearchText);

    private HashSet<int> FolderWithDescendants(int folderId)
    {
        var ids = new HashSet<int> { folderId };
        bool added;
        // This repeats whole passes until a pass adds nothing. A folder joins the set only once
        // its parent is already in it, so a child listed before its parent is picked up on a later
        // pass. ids.Add returning false keeps each id from counting as new twice.
        do
        {
            added = false;
            foreach (var folder in Folders)
                if (folder.ParentId is { } parentId && ids.Contains(parentId) && ids.Add(folder.Id))
                    added = true;
        } while (added);
        return ids;
    }

    // Re-points OpenedFolder at the freshly loaded instance of the same folder (or clears it if gone).
    private void ResyncOpenedFolder(int? previousFolderId)
    {
        // With nothing opened, the view stays at the top level. If the folder is gone,
        // FirstOrDefault yields null, which is also the top level.
        if (previousFolderId is not { } id)
            return;
        OpenedFolder = Folders.FirstOrDefault(f => f.Id == id);
    }

    // A folder id that no longer exists counts as the top level.
    private static int? KnownFolderOrRoot(int? folderId, HashSet<int> known)
        => folderId is { } id && known.Contains(id) ? id : null;

    private static string ColorForStatus(TaskState status) => status switch
    {
        TaskState.InProgress => "#F59E0B",
        TaskState.Completed => "#10B981",
        _ => "#94A3B8",
    };

    /// <summary>
    /// The column views share the same collections that RebuildKanban fills. Reordering columns
    /// therefore needs no task reload. Unknown statuses land in Not Started, as in RebuildKanban.
    /// </summary>
    private ObservableCollection<TaskItem> TasksForStatus(TaskState status) => status switch
    {
        TaskState.InProgress => KanbanInProgress,
        TaskState.Completed => KanbanCompleted,
        _ => KanbanNotStarted,
    };

    private void RebuildKanbanColumns()
    {
        var settings = _kanbanSettingsService.Load();
        KanbanColumns.Clear();
        foreach (var column in settings.Columns.OrderBy(c => c.Order))
        {
            KanbanColumns.Add(new KanbanColumnView
            {
                Status = column.Status,
                Title = column.Title,
                ColorHex = ColorForStatus(column.Status),
                Tasks = TasksForStatus(column.Status)
            });
        }
    }

    [RelayCommand]
    private void RenameKanbanColumn(KanbanColumnView column)
    {
        // No rebuild is needed here, because the bound column already shows the new title.
        _kanbanSettingsService.Rename(column.Status, column.Title);
    }

    [RelayCommand]
    private void MoveKanbanColumnEarlier(KanbanColumnView column)
    {
        _kanbanSettingsService.Move(column.Status, -1);
        RebuildKanbanColumns();
    }

    [RelayCommand]
    private void MoveKanbanColumnLater(KanbanColumnView column)
    {
        _kanbanSettingsService.Move(column.Status, 1);
        RebuildKanbanColumns();
    }

    public async Task LoadAsync()
    {
        // The opened folder's id is captured first because the Folders instances are replaced
        // below. ResyncOpenedFolder then finds the new instance by that id.
        var openedFolderId = OpenedFolder?.Id;
        _taskService.RefreshTrackedData();

        // Each list is cleared only once its rows are read, so a load that overlaps another still
        // fills it once.
        var projects = await _projectService.GetAllAsync();
        Projects.Clear();
        foreach (var project in projects)
            Projects.Add(project);

        var folders = await _folderService.GetAllAsync();
        Folders.Clear();
        foreach (var folder in folders)
            Folders.Add(folder);
        ResyncOpenedFolder(openedFolderId);

        await ReloadFilesAsync(refresh: false);

        var tasks = await _taskService.GetAllAsync();
        Tasks.Clear();
        foreach (var task in tasks)
            Tasks.Add(task);

        // The merge must come after Tasks is refilled. Tasks.Clear also dropped the ghost rows,
        // and only the merge brings them back.
        await MergeRemoteTasksAsync();

        var config = _syncConfigService.Load();
        // The poll timer runs only while data sync is enabled and a room code is set, and every
        // load re-checks this.
        if (config.DataSyncEnabled && !string.IsNullOrWhiteSpace(config.RoomCode))
            _syncPollTimer.Start();
        else
            _syncPollTimer.Stop();

        RefreshView();
        DataChanged?.Invoke();
    }

    public async Task LoadForProjectAsync(int projectId)
    {
        await LoadAsync();
        // Rows of other projects are removed from Tasks after LoadAsync has refreshed, and ghost
        // rows are included in that removal.
        foreach (var task in Tasks.Where(t => t.ProjectId != projectId).ToList())
            Tasks.Remove(task);
        RefreshView();
    }

    // Pulls the room's shared tasks: other members' tasks show up as ghost rows (Id 0, not stored
    // locally), local copies are updated unless they were edited here more recently.
    private async Task MergeRemoteTasksAsync()
    {
        var config = _syncConfigService.Load();
        if (!config.DataSyncEnabled || string.IsNullOrWhiteSpace(config.RoomCode))
            return;

        try
        {
            var remoteTasks = await _groupSyncService.GetTasksAsync(config.RoomCode.Trim());
            var remoteIds = remoteTasks.Select(d => d.RemoteId).ToHashSet();

            // Ghost rows whose shared copy is gone from the room.
            foreach (var stale in Tasks.Where(t => t.Id == 0 && !remoteIds.Contains(t.RemoteId ?? string.Empty)).ToList())
                Tasks.Remove(stale);

            foreach (var dto in remoteTasks)
            {
                var existing = Tasks.FirstOrDefault(t => t.RemoteId == dto.RemoteId);
                if (existing == null)
                {
                    // A remote task with no local row is shown as a ghost only when another member
                    // owns it. One owned under this user's name is not added back.
                    if (dto.OwnerName != OwnName)
                    {
                        var ghost = new TaskItem { Id = 0 };
                        GroupSyncService.ApplyTo(dto, ghost);
                        Tasks.Add(ghost);
                    }
                }
                else if (existing.Id == 0)
                {
                    GroupSyncService.ApplyTo(dto, existing);
                }
                else
                {
                    // The local copy wins when it was edited here after the shared copy's last
                    // update. PushTaskAsync stamps LastEditedAt in UTC, so this comparison relies
                    // on UpdatedAt being UTC as well.
                    if (existing.LastEditedAt is { } localEdit && localEdit > dto.UpdatedAt)
                    {
                        DebugLog($"MergeRemoteTasksAsync: SKIP (local newer) task={existing.Id} Remote={existing.RemoteId} local={localEdit:O} dtoUpdated={dto.UpdatedAt:O} dtoCompleted={dto.IsCompleted}");
                        continue;
                    }

                    var before = (existing.Title, existing.Description, existing.DueDate, existing.Priority, existing.Status);
                    // The local Project reference is kept and put back after ApplyTo, so whatever
                    // ApplyTo writes there does not replace it.
                    var project = existing.Project;
                    GroupSyncService.ApplyTo(dto, existing);
                    existing.Project = project;
                    var after = (existing.Title, existing.Description, existing.DueDate, existing.Priority, existing.Status);
                    // Value tuples compare field by field. The row is saved only when the title,
                    // description, due date, priority or status changed. Other fields taken from
                    // the shared copy stay in memory until something else saves the task.
                    if (!before.Equals(after))
                    {
                        try
                        {
                            await _taskService.UpdateAsync(existing);
                        }
                        catch { }
                    }
                }
            }

            // This refresh runs only when the whole merge got through. Any failure skips it along
            // with the remaining updates.
            RefreshView();
        }
        catch { }
    }

    private async Task PushTaskAsync(TaskItem task, string actionDescription = "عدّل بيانات المهمة")
    {
        var config = _syncConfigService.Load();
        // Nothing is pushed while sync is off. A task without a RemoteId is never pushed, so copies
        // and tasks created while sync was off stay local.
        if (!config.DataSyncEnabled || string.IsNullOrWhiteSpace(config.RoomCode) || string.IsNullOrWhiteSpace(task.RemoteId))
        {
            DebugLog($"PushTaskAsync: early return (sync off, no RoomCode or no RemoteId) task={task.Id} Remote={task.RemoteId}");
            return;
        }

        try
        {
            DebugLog($"PushTaskAsync: pushing task={task.Id} Remote={task.RemoteId} IsCompleted={task.IsCompleted} Status={task.Status}");
            await _groupSyncService.PushTaskAsync(GroupSyncService.ToDto(task, config.RoomCode.Trim(), OwnName));
            // History is written only after the task itself was pushed. If the push throws, no
            // history entry is recorded.
            await _groupSyncService.PushTaskHistoryAsync(task.RemoteId, OwnName, actionDescription);
            DebugLog("PushTaskAsync: push + history ok");

            // The edit stamp is set only after a successful push. MergeRemoteTasksAsync compares
            // it with the shared copy to decide which side is newer. A ghost row (Id 0) keeps the
            // stamp in memory only.
            task.LastEditedBy = OwnName;
            task.LastEditedAt = DateTime.UtcNow;
            if (task.Id != 0)
            {
                try
                {
                    await _taskService.UpdateAsync(task);
                }
                catch (Exception ex)
                {
                    DebugLog("PushTaskAsync: stamp UpdateAsync failed: " + ex.Message);
                }
            }
        }
        catch (Exception ex)
        {
            DebugLog("PushTaskAsync: push threw: " + ex.Message);
        }
    }

    [RelayCommand]
    private async Task ShowHistoryAsync(TaskItem task)
    {
        if (string.IsNullOrWhiteSpace(task.RemoteId))
            return;

        List<TaskHistoryEntryDto> history;
        try
        {
            history = await _groupSyncService.GetTaskHistoryAsync(task.RemoteId);
        }
        catch
        {
            // If fetching the history fails, the dialog still opens with an empty list.
            history = new List<TaskHistoryEntryDto>();
        }

        await DialogHost.Show(new TaskHistoryDialog(task.Title, history), "RootDialog");
    }

    private void RefreshView()
    {
        if (SuppressRefresh)
            return;

        var taskRows = new List<object>();
        var folderRows = new List<object>();

        // Plain view = nothing is narrowing the list, so rows are shown level by level.
        var plain = !HasActiveListFilter;
        var folderIds = Folders.Select(f => f.Id).ToHashSet();
        int? level = OpenedFolder?.Id;
        // In a slice browsed from inside a folder, hits are limited to that folder and its subfolders.
        var openedScope = !plain && OpenedFolder != null ? FolderWithDescendants(OpenedFolder.Id) : null;

        bool FolderMatchesLevel(int? folderId)
        {
            // In the plain view only the opened level is shown. An item whose folder no longer
            // exists is shown at the top level.
            if (plain)
                return KnownFolderOrRoot(folderId, folderIds) == level;
            // In a filtered view opened inside a folder, only items in that folder's subtree
            // match. Items with no folder are excluded.
            if (openedScope != null)
                return folderId is { } id && openedScope.Contains(id);
            return true;
        }

        foreach (var task in Tasks)
            if (TaskMatchesFilters(task) && FolderMatchesLevel(task.FolderId))
                taskRows.Add(task);
        foreach (var note in StickyNotes)
            if (NoteMatchesFilters(note) && FolderMatchesLevel(note.FolderId))
                taskRows.Add(note);

        // In the plain view the current level's folders are listed, with counts of what lies
        // directly inside each of them.
        if (plain)
        {
            foreach (var folder in Folders.Where(f => KnownFolderOrRoot(f.ParentId, folderIds) == level))
            {
                // Only items directly inside the folder are counted, and files are not filtered. A
                // folder holding 2 tasks, 1 note and 1 file, plus a subfolder with 5 tasks, shows
                // 4 items and 1 subfolder.
                var itemCount = Tasks.Count(t => t.FolderId == folder.Id && TaskMatchesFilters(t))
                              + StickyNotes.Count(n => n.FolderId == folder.Id && NoteMatchesFilters(n))
                              + Files.Count(f => f.FolderId == folder.Id);
                var childFolderCount = Folders.Count(f => f.ParentId == folder.Id);
                folderRows.Add(new FolderRow(folder, itemCount, childFolderCount));
            }
        }
        else if (!string.IsNullOrWhiteSpace(SearchText))
        {
            // A search also lists the folders whose name contains the term.
            foreach (var folder in Folders.Where(f => f.Name.Contains(SearchText, StringComparison.CurrentCultureIgnoreCase)))
            {
                // Search-hit folders count everything directly inside them, with no filter applied
                // to the contents.
                var itemCount = Tasks.Count(t => t.FolderId == folder.Id) + StickyNotes.Count(n => n.FolderId == folder.Id) + Files.Count(f => f.FolderId == folder.Id);
                var childFolderCount = Folders.Count(f => f.ParentId == folder.Id);
                folderRows.Add(new FolderRow(folder, itemCount, childFolderCount));
            }
        }

        // Tasks and sticky notes are sorted together by the chosen order; folder rows stay on top.
        taskRows.Sort(CompareRows);

        CombinedRows.Clear();
        foreach (var row in folderRows) CombinedRows.Add(row);
        foreach (var row in taskRows) CombinedRows.Add(row);

        // Folder rows count here too, so a level with only folders is not shown as empty.
        HasNoVisibleTasks = CombinedRows.Count == 0;
        RebuildBreadcrumbs();
        RebuildKanban();
        RebuildCalendarDays();
        RebuildTimeline();
        RebuildToday();
        ViewRefreshed?.Invoke();
    }

    public async Task ReorderRowAsync(object dragged, object target)
    {
        if (dragged == target || dragged is not (TaskItem or StickyNote) || target is not (TaskItem or StickyNote))
            return;

        // Only task/note rows take part in the manual order — dropping a card back onto itself,
        // or onto a folder, is ignored.
        var ordered = CombinedRows.Where(r => r is TaskItem or StickyNote).ToList();
        var from = ordered.IndexOf(dragged);
        if (from < 0)
            return;

        ordered.RemoveAt(from);
        // The target's index is read after the dragged row has been taken out, so the dragged row
        // lands just before the target. With A B C D, dropping A on C gives B A C D. Dropping D on
        // B gives A D B C.
        var to = ordered.IndexOf(target);
        // If the target is not among the visible task and note rows, the dragged row goes to the
        // end.
        ordered.Insert(to < 0 ? ordered.Count : to, dragged);

        // SortOrder is renumbered 0..n-1 across the visible task and note rows only, and a row is
        // saved only when its number changed. Rows hidden by the current filter or folder level
        // keep their old SortOrder.
        for (var i = 0; i < ordered.Count; i++)
        {
            if (ordered[i] is TaskItem task)
            {
                if (task.SortOrder == i)
                    continue;
                task.SortOrder = i;
                // A ghost row (another member's task, Id 0) is renumbered in memory only.
                if (task.Id != 0)
                    await _taskService.UpdateAsync(task);
            }
            else if (ordered[i] is StickyNote note && note.SortOrder != i)
            {
                note.SortOrder = i;
                await _stickyNoteService.UpdateAsync(note);
            }
        }

        RefreshView();
    }

    private void RebuildKanban()
    {
        KanbanNotStarted.Clear();
        KanbanInProgress.Clear();
        KanbanCompleted.Clear();

        // Kanban, calendar, timeline and today views use only search and project. The smart
        // filter, the folder level and HideNotes do not affect them.
        foreach (var task in Tasks.Where(BaseTaskMatchesFilters))
        {
            var column = task.Status switch
            {
                TaskState.InProgress => KanbanInProgress,
                TaskState.Completed => KanbanCompleted,
                _ => KanbanNotStarted
            };
            column.Add(task);
        }
    }

    private void RebuildCalendarDays()
    {
        CalendarDays.Clear();

        var monthStart = new DateTime(CalendarDisplayedMonth.Year, CalendarDisplayedMonth.Month, 1);
        // Back up to the start of the week, which begins on Saturday.
        var gridStart = monthStart.AddDays(-(((int)monthStart.DayOfWeek + 1) % 7));

        // The grid is 42 cells, six rows of seven days, so it always holds the whole month. A
        // 31-day month that starts on a Friday touches six Saturday-based weeks.
        for (var i = 0; i < 42; i++)
        {
            var date = gridStart.AddDays(i);
            CalendarDays.Add(new TaskCalendarDayCell
            {
                Date = date,
                IsCurrentMonth = date.Month == CalendarDisplayedMonth.Month,
                IsToday = date.Date == DateTime.Today,
                TaskCount = Tasks.Count(t => BaseTaskMatchesFilters(t) && t.DueDate?.Date == date.Date)
            });
        }

        RefreshCalendarSelectedDay();
    }

    private void RefreshCalendarSelectedDay()
    {
        CalendarSelectedDayTasks.Clear();
        foreach (var task in Tasks
            .Where(t => BaseTaskMatchesFilters(t) && t.DueDate?.Date == CalendarSelectedDate.Date)
            .OrderBy(t => t.DueDate))
        {
            CalendarSelectedDayTasks.Add(task);
        }
    }

    private void RebuildTimeline()
    {
        TimelineGroups.Clear();

        var groups = Tasks
            .Where(BaseTaskMatchesFilters)
            .GroupBy(t => t.DueDate?.Date)
            .OrderBy(g => g.Key ?? DateTime.MaxValue);

        foreach (var group in groups)
        {
            TimelineGroups.Add(new TaskTimelineGroup
            {
                Date = group.Key,
                DateLabel = group.Key?.ToString("dddd d MMMM yyyy", ArabicCulture) ?? "بلا تاريخ استحقاق",
                Items = group.OrderBy(t => t.DueDate).ToList()
            });
        }
    }

    private void RebuildToday()
    {
        TodayTasks.Clear();
        TodayOverdueTasks.Clear();

        var today = DateTime.Today;
        foreach (var task in Tasks
            .Where(t => BaseTaskMatchesFilters(t) && !t.IsCompleted && t.DueDate?.Date == today)
            .OrderBy(t => t.DueDate))
        {
            TodayTasks.Add(task);
        }

        foreach (var task in Tasks.Where(t => BaseTaskMatchesFilters(t) && t.IsOverdue).OrderBy(t => t.DueDate))
            TodayOverdueTasks.Add(task);
    }

    // Kept so existing call sites still compile; delegates to RefreshView.
    public void RefreshCombinedRows()
    {
        RefreshView();
    }

    private int CompareRows(object a, object b) => CurrentSort switch
    {
        TaskSortOption.Oldest => GetCreatedAt(a).CompareTo(GetCreatedAt(b)),
        TaskSortOption.Priority => GetPriorityRank(b).CompareTo(GetPriorityRank(a)),
        TaskSortOption.DueDate => GetDueDate(a).CompareTo(GetDueDate(b)),
        TaskSortOption.Manual => GetSortOrder(a).CompareTo(GetSortOrder(b)),
        _ => GetCreatedAt(b).CompareTo(GetCreatedAt(a)),
    };

    private static int GetSortOrder(object row) => row switch
    {
        TaskItem task => task.SortOrder,
        StickyNote note => note.SortOrder,
        _ => 0,
    };

    private static DateTime GetCreatedAt(object row) => row switch
    {
        TaskItem task => task.CreatedAt,
        StickyNote note => note.CreatedAt,
        _ => DateTime.MinValue,
    };

    private static DateTime GetDueDate(object row) => row switch
    {
        TaskItem task => task.DueDate ?? DateTime.MaxValue,
        StickyNote note => note.DueDate ?? DateTime.MaxValue,
        _ => DateTime.MaxValue,
    };

    private static int GetPriorityRank(object row) => row is TaskItem task ? (int)task.Priority : -1;

    // Search and project filter only; shared by the list and the kanban/calendar/timeline/today views.
    private bool BaseTaskMatchesFilters(TaskItem task)
    {
        if (!string.IsNullOrWhiteSpace(SearchText)
            && !task.Title.Contains(SearchText, StringComparison.CurrentCultureIgnoreCase)
            && !(task.Description?.Contains(SearchText, StringComparison.CurrentCultureIgnoreCase) ?? false))
            return false;

        if (ProjectFilter != null && task.ProjectId != ProjectFilter.Id)
            return false;

        return true;
    }

    private bool TaskMatchesFilters(TaskItem task)
    {
        if (!BaseTaskMatchesFilters(task))
            return false;

        var today = DateTime.Today;
        return CurrentFilter switch
        {
            TaskFilter.Today => task.DueDate.HasValue && task.DueDate.Value.Date == today,
            TaskFilter.Yesterday => task.DueDate.HasValue && task.DueDate.Value.Date == today.AddDays(-1),
            TaskFilter.Tomorrow => task.DueDate.HasValue && task.DueDate.Value.Date == today.AddDays(1),
            TaskFilter.SpecificDate => task.DueDate.HasValue && SpecificDateFilter.HasValue
                && task.DueDate.Value.Date == SpecificDateFilter.Value.Date,
            TaskFilter.ThisWeek => task.DueDate.HasValue && task.DueDate.Value.Date >= today
                && task.DueDate.Value.Date < today.AddDays(7),
            TaskFilter.Overdue => task.IsOverdue,
            TaskFilter.InProgress => task.Status == TaskState.InProgress,
            TaskFilter.Completed => task.IsCompleted,
            TaskFilter.Notes => false,
            _ => true,
        };
    }

    private bool NoteMatchesFilters(StickyNote note)
    {
        if (HideNotes)
            return false;

        // Notes pass only the All and Notes filters, because the smart filters are about task
        // dates and status.
        if (CurrentFilter is not (TaskFilter.All or TaskFilter.Notes))
            return false;

        if (ProjectFilter != null && note.ProjectId != ProjectFilter.Id)
            return false;

        if (string.IsNullOrWhiteSpace(SearchText))
            return true;

        return note.Title.Contains(SearchText, StringComparison.CurrentCultureIgnoreCase)
            || note.Content.Contains(SearchText, StringComparison.CurrentCultureIgnoreCase);
    }

    private async Task ReloadProjectsAsync()
    {
        // The projects are fetched before the list is cleared, so the list is not left empty
        // during the await.
        var loaded = await _projectService.GetAllAsync();
        Projects.Clear();
        foreach (var p in loaded)
            Projects.Add(p);
    }

    public void RefreshExplorerViews()
    {
        RefreshView();
    }

    public async Task DeleteTasksAsync(IEnumerable<TaskItem> tasks)
    {
        // Ghost rows (Id 0) are skipped. The local delete happens first, and a failed remote
        // delete does not stop it.
        foreach (var task in tasks.Where(t => t.Id != 0).ToList())
        {
            await _taskService.DeleteAsync(task.Id);
            if (!string.IsNullOrWhiteSpace(task.RemoteId))
            {
                try
                {
                    await _groupSyncService.DeleteTaskAsync(task.RemoteId);
                }
                catch { }
            }

            Tasks.Remove(task);
        }

        RefreshView();
        DataChanged?.Invoke();
    }

    // Copies tasks into a folder. Returns what was made so a move can undo exactly that — and only that,
    // rather than guessing by title later, which could also hit a pre-existing task with the same name.
    public async Task<List<TaskItem>> DuplicateTasksAsync(IEnumerable<TaskItem> tasks, int? folderId)
    {
        var made = new List<TaskItem>();
        // Ghost rows are skipped. The excluded properties leave the copy without a RemoteId, so it
        // is not shared.
        foreach (var source in tasks.Where(t => t.Id != 0))
        {
            var copy = new TaskItem();
            foreach (var property in typeof(TaskItem).GetProperties())
            {
                if (!property.CanRead || !property.CanWrite || NotCopiedTaskProperties.Contains(property.Name))
                    continue;
                property.SetValue(copy, property.GetValue(source));
            }
            copy.FolderId = folderId;

            // Mark it as a copy only when the name would otherwise collide in the target folder.
            if (Tasks.Any(t => t.FolderId == folderId && t.Title == source.Title))
                copy.Title = source.Title + " - نسخة";

            // Subtasks are rebuilt as new objects, because SubTasks is excluded from the property
            // copy.
            copy.SubTasks = source.SubTasks
                .Select(s => new SubTask { Title = s.Title, IsCompleted = s.IsCompleted })
                .ToList();
            made.Add(await _taskService.AddAsync(copy));
            Tasks.Add(copy);
        }

        RefreshView();
        DataChanged?.Invoke();
        return made;
    }

    // null = move to the top level ("الرئيسية").
    public async Task MoveTasksAsync(IEnumerable<TaskItem> tasks, int? folderId)
    {
        foreach (var task in tasks.Where(t => t.Id != 0))
        {
            task.FolderId = folderId;
            await _taskService.UpdateAsync(task);
        }

        RefreshView();
        DataChanged?.Invoke();
    }

    // Sets the due date of the given tasks, or clears it when dueDate is null.
    public async Task ChangeDueDateAsync(IEnumerable<TaskItem> tasks, DateTime? dueDate)
    {
        foreach (var task in tasks.Where(t => t.Id != 0))
        {
            task.DueDate = dueDate;
            await _taskService.UpdateAsync(task);
            await PushTaskAsync(task, "حدّث تاريخ الاستحقاق");
        }

        RefreshView();
        DataChanged?.Invoke();
    }

    public async Task PostponeOverdueTasksToTomorrowAsync()
    {
        var tomorrow = DateTime.Today.AddDays(1);
        var config = _syncConfigService.Load();
        // A snapshot is taken, because Tasks can change during the awaits below.
        foreach (var task in Tasks.Where(t => t.IsOverdue).ToList())
        {
            // A ghost row moves only in RestrictedEdit mode, as in ChangeStatusAsync.
            if (task.Id == 0 && config.SharingMode != TaskSharingMode.RestrictedEdit) continue;
            // Keeps the original time of day; only the date moves to tomorrow.
            task.DueDate = tomorrow.Add(task.DueDate!.Value.TimeOfDay);
            if (task.Id != 0)
                await _taskService.UpdateAsync(task);
            await PushTaskAsync(task, "أجّل المهمة إلى الغد");
        }

        RefreshView();
        DataChanged?.Invoke();
    }

    public async Task ChangeStatusAsync(IEnumerable<TaskItem> tasks, TaskState status)
    {
        var config = _syncConfigService.Load();
        foreach (var task in tasks.ToList())
        {
            // A ghost row (belongs to another member, not stored locally) can only be changed in
            // RestrictedEdit mode — the same per-row rule SetStatusAsync enforces.
            if (task.Id == 0 && config.SharingMode != TaskSharingMode.RestrictedEdit) continue;

            task.Status = status;
            if (task.Id != 0)
                await _taskService.UpdateAsync(task);
            await PushTaskAsync(task, StatusHistoryText(status));
        }

        RefreshView();
        DataChanged?.Invoke();
    }

    // null = move to the top level ("الرئيسية"). Returns how many of the moves succeeded.
    public async Task<int> MoveFoldersAsync(IEnumerable<int> folderIds, int? newParentId)
    {
        var moved = 0;
        // Each move is attempted even when earlier ones fail, and folders are reloaded once at the
        // end.
        foreach (var folderId in folderIds)
            if (await _folderService.MoveAsync(folderId, newParentId))
                moved++;
        await ReloadFoldersAsync();
        return moved;
    }

    // The folder's id followed by the ids of all its subfolders, breadth-first.
    public List<int> SubtreeIds(int folderId)
    {
        var ids = new List<int> { folderId };
        // The list grows while it is walked, so each added id is expanded later. The result is
        // breadth-first. For folder 1 with children 2 and 3, where 2 has child 4, the result is
        // [1, 2, 3, 4].
        for (var i = 0; i < ids.Count; i++)
            ids.AddRange(Folders.Where(f => f.ParentId == ids[i]).Select(f => f.Id));
        return ids;
    }

    // A folder that is (or contains) a Windows link may only disconnect. "Deleting" it would otherwise
    // delete the real folder on disk — exactly what this code must never do without explicit consent.
    public bool HasDiskLink(int folderId)
    {
        var ids = SubtreeIds(folderId);
        // True when the folder or any folder below it has a LinkedPath.
        return Folders.Any(f => ids.Contains(f.Id) && f.LinkedPath != null);
    }

    // Every delete path shares this, so the warning means the same thing whichever it is.
    public string ContentSummary(int folderId)
    {
        var ids = SubtreeIds(folderId);
        var parts = new List<string>();
        // The subtree list includes the folder itself, hence the minus one. Files with a DeletedAt
        // value are not counted.
        var subfolders = ids.Count - 1;
        var files = Files.Count(f => !f.DeletedAt.HasValue && f.FolderId is { } fid && ids.Contains(fid));
        var items = Tasks.Count(t => t.FolderId is { } fid && ids.Contains(fid));
        var notes = StickyNotes.Count(n => n.FolderId is { } fid && ids.Contains(fid));
        if (subfolders > 0) parts.Add($"{subfolders} مجلد فرعي");
        if (files > 0) parts.Add($"{files} ملف");
        if (items > 0) parts.Add($"{items} مهمة");
        if (notes > 0) parts.Add($"{notes} ملاحظة");
        // Only non-zero counts appear. For example, two subfolders and three tasks read "وفيه: 2
        // مجلد فرعي، 3 مهمة.".
        return parts.Count == 0 ? "المجلد فارغ." : "وفيه: " + string.Join("، ", parts) + ".";
    }

    // Deletes a folder with everything inside it (subfolders + linked files) — all recoverable.
    public async Task DeleteFoldersAsync(IEnumerable<int> folderIds, bool purgeLinkedFiles = false)
    {
        foreach (var folderId in folderIds)
        {
            // Sticky note windows anywhere in the subtree are closed before the folder is deleted.
            var ids = SubtreeIds(folderId);
            // Close the windows of sticky notes filed anywhere in the subtree first, and take the
            // notes off the shell's list, since they go to the trash with the folder.
            foreach (var note in StickyNotes.Where(n => n.FolderId is { } fid && ids.Contains(fid)).ToList())
            {
                _stickyNoteWindowManager?.CloseWindow(note.Id);
                StickyNotes.Remove(note);
            }
            await _folderService.DeleteAsync(folderId, purgeLinkedFiles);
        }
        await ReloadFoldersAsync();
        await LoadAsync();
    }

    // A container has a color and a chosen icon besides its name.
    public Task<Folder> AddContainerAsync(string name, string? color, string? iconKind)
        => _folderService.AddContainerAsync(name, color, iconKind);

    public async Task UpdateContainerAsync(int containerId, string name, string? color, string? iconKind)
    {
        await _folderService.UpdateContainerAsync(containerId, name, color, iconKind);
        await ReloadFoldersAsync();
    }

    public async Task RenameFolderAsync(int folderId, string name)
    {
        var folder = Folders.FirstOrDefault(f => f.Id == folderId);
        if (folder == null) return;
        // Only the name changes, and the folder's current color is passed back.
        await _folderService.UpdateAsync(folderId, name, folder.Color);
        await ReloadFoldersAsync();
    }

    public async Task RenameTaskAsync(TaskItem task, string title)
    {
        if (task.Id == 0) return;
        task.Title = title;
        // The detail page keeps the object it opened with; a reload since then put a new one in
        // the list and the context, and that one is saved.
        var current = Tasks.FirstOrDefault(t => t.Id == task.Id) ?? task;
        current.Title = title;
        await _taskService.UpdateAsync(current);
        await PushTaskAsync(current, "عدّل بيانات المهمة");
        RefreshView();
        DataChanged?.Invoke();
    }

    public async Task SaveTaskContentSummaryAsync(TaskItem task, string? contentSummary, bool useChatContentForSummary)
    {
        if (task.Id == 0) return;
        await _taskService.SetContentSummaryAsync(task.Id, contentSummary, useChatContentForSummary);
        // This mirrors what is stored: whitespace becomes null, and any other text is trimmed.
        task.ContentSummary = string.IsNullOrWhiteSpace(contentSummary) ? null : contentSummary.Trim();
        task.UseChatContentForSummary = useChatContentForSummary;
        RefreshView();
        DataChanged?.Invoke();
    }

    public async Task SetFoldersTagAsync(IEnumerable<int> folderIds, string? color)
    {
        await _folderService.SetTagAsync(folderIds, color);
        // Must refresh, or the explorer keeps rendering the old tag until some other action happens.
        await ReloadFoldersAsync();
    }

    public async Task SetFoldersFavoriteAsync(IEnumerable<int> folderIds, bool favorite)
    {
        await _folderService.SetFavoriteAsync(folderIds, favorite);
        await ReloadFoldersAsync();
    }

    public Task<Folder> AddFolderAsync(string name, int? parentId, string? color)
        => _folderService.AddAsync(name, parentId, color);

    public async Task ReloadFilesAsync(bool refresh = true)
    {
        var loaded = await _fileService.GetAllAsync();
        Files.Clear();
        foreach (var f in loaded)
            Files.Add(f);

        // refresh:false when the caller rebuilds the rows itself right afterwards (e.g. LoadAsync).
        if (refresh)
            RefreshView();
    }

    public async Task ReloadFoldersAsync()
    {
        var previousFolderId = OpenedFolder?.Id;
        var loaded = await _folderService.GetAllAsync();
        Folders.Clear();
        foreach (var f in loaded)
            Folders.Add(f);
        ResyncOpenedFolder(previousFolderId);
        RefreshView();
    }

    public async Task ReloadTasksAsync()
    {
        // This drops ghost rows, and they come back on the next merge.
        var loaded = await _taskService.GetAllAsync();
        Tasks.Clear();
        foreach (var t in loaded)
            Tasks.Add(t);
        RefreshView();
        DataChanged?.Invoke();
    }

    [RelayCommand]
    private async Task CreateFolderAsync()
    {
        // With no folders at all, the picker is skipped and the new folder is created at the
        // current level.
        Folder? parent = OpenedFolder;
        // Pre-select whatever folder is currently being browsed — hitting Confirm straight away still
        // creates inside that folder; changing the choice creates there instead.
        if (Folders.Count > 0)
        {
            var picked = await DialogHost.Show(new ContainerPickerDialog("مكان الحفظ", "اختر المكان الذي تريد إنشاء المجلد الجديد فيه", "اختيار", Folders, showRootOption: true, rootDisplay: "المستوى الأعلى (بلا مجلد أب)", preselected: OpenedFolder), "RootDialog");
            // The picker returns a sentinel instance for the top level, which is why this is a
            // reference comparison. Any other non-folder result, including closing the dialog,
            // counts as a cancel.
            if (ReferenceEquals(picked, ContainerPickerDialog.RootContainer))
                parent = null;
            else if (picked is Folder chosen)
                parent = chosen;
            else
                return; // cancelled
        }
        await CreateFolderInAsync(parent);
    }

    // Asks for a name only — the parent has already been decided elsewhere (right-click on a folder
    // card, the "+ مجلد فرعي" button in breadcrumbs, or this command's own picker above).
    public async Task CreateFolderInAsync(Folder? parent)
    {
        var result = await DialogHost.Show(new FolderNameDialog(
            title: parent == null ? "مجلد جديد" : "مجلد فرعي جديد",
            confirmText: "إنشاء",
            initialName: "",
            subtitle: parent == null ? null : "سيُنشأ داخل: " + parent.DisplayPath,
            showColorPicker: true),
            "RootDialog") as FolderDialogResult;
        if (result == null) return;

        await _folderService.AddAsync(result.Name, parent?.Id, result.Color);
        await ReloadFoldersAsync();
    }

    /// <summary>The breadcrumb menu's "new container": a name and colour; the icon starts as the default.</summary>
    [RelayCommand]
    private async Task NewContainerAsync()
    {
        if (await DialogHost.Show(new FolderNameDialog(title: "حاوية جديدة", confirmText: "إنشاء", initialName: "", showColorPicker: true), "RootDialog") is not FolderDialogResult result) return;
        await AddContainerAsync(result.Name, result.Color, null);
        await ReloadFoldersAsync();
    }

    [RelayCommand]
    private async Task EditFolderAsync(Folder folder)
    {
        var result = await DialogHost.Show(new FolderNameDialog(title: "تعديل المجلد", confirmText: "حفظ", initialName: folder.Name, currentColor: folder.Color, showColorPicker: true), "RootDialog") as FolderDialogResult;
        if (result == null) return;

        await _folderService.UpdateAsync(folder.Id, result.Name, result.Color);
        await ReloadFoldersAsync();
    }

    [RelayCommand]
    private async Task DeleteFolderAsync(Folder folder)
    {
        // This check runs before any confirmation. A folder with a disk link anywhere in its
        // subtree is never passed on to DeleteFoldersAsync from here.
        if (HasDiskLink(folder.Id))
        {
            MessageBox.Show("هذا المجلد مرتبط بمجلد أو قرص في ويندوز، أو يحتوي على ما هو مرتبط.\nافصل الربط أولًا؛ والبرنامج لا يحذف أي شيء من القرص أبدًا.", "المجلدات", MessageBoxButton.OK, MessageBoxImage.Warning);
            return;
        }

        var confirmed = await DialogHost.Show(new ConfirmDialog($"هل تريد حذف مجلد \"{folder.Name}\" وكل ما بداخله؟\n{ContentSummary(folder.Id)}\n" + "سيُنقل كله إلى سلة المحذوفات ويمكنك استعادته منها."), "RootDialog");
        if (confirmed is not true) return;

        // Step out to the parent before deleting, so the view is not left on a folder that no
        // longer exists. The parent is looked up in the current Folders list.
        if (OpenedFolder?.Id == folder.Id)
            OpenedFolder = folder.ParentId is { } parentId ? Folders.FirstOrDefault(f => f.Id == parentId) : null;

        await DeleteFoldersAsync(new[] { folder.Id });
    }

    [RelayCommand]
    private async Task AddTaskAsync(Folder? presetFolder)
    {
        // The lists are reloaded so the dialog offers current projects and folders. The preset
        // folder is then matched by Id, because reloading replaced the instances.
        await ReloadProjectsAsync();
        await ReloadFoldersAsync();

        var dialogVm = new TaskEditDialogViewModel("مهمة جديدة", Projects, Folders);
        if (presetFolder != null)
            dialogVm.SelectedFolder = Folders.FirstOrDefault(f => f.Id == presetFolder.Id);

        var result = await DialogHost.Show(new TaskEditDialog { DataContext = dialogVm }, "RootDialog");
        if (result is not true || string.IsNullOrWhiteSpace(dialogVm.Title)) return;

        var task = new TaskItem();
        dialogVm.ApplyTo(task);
        foreach (var item in dialogVm.SubTasks)
            task.SubTasks.Add(new SubTask { Title = item.Title, IsCompleted = item.IsCompleted });

        // The task is stored first. It then receives a RemoteId and owner and is saved again, and
        // only then pushed, because PushTaskAsync returns early without a RemoteId.
        await _taskService.AddAsync(task);
        var config = _syncConfigService.Load();
        if (config.DataSyncEnabled && !string.IsNullOrWhiteSpace(config.RoomCode))
        {
            task.RemoteId = Guid.NewGuid().ToString();
            task.OwnerName = OwnName;
            await _taskService.UpdateAsync(task);
            await PushTaskAsync(task, "أنشأ المهمة");
        }
        await LoadAsync();
    }

    [RelayCommand]
    private void BeginQuickAdd()
    {
        QuickAddTitle = string.Empty;
        IsQuickAdding = true;
    }

    public void CancelQuickAdd()
    {
        IsQuickAdding = false;
        QuickAddTitle = string.Empty;
    }

    public async Task CommitQuickAddAsync()
    {
        // Whitespace-only input closes quick add without creating anything.
        var title = QuickAddTitle.Trim();
        if (string.IsNullOrWhiteSpace(title))
        {
            CancelQuickAdd();
            return;
        }

        // The due date includes the current time of day, not just today's date.
        var task = new TaskItem { Title = title, DueDate = DateTime.Now };
        if (OpenedFolder != null)
            task.FolderId = OpenedFolder.Id;
        await _taskService.AddAsync(task);
        var config = _syncConfigService.Load();
        if (config.DataSyncEnabled && !string.IsNullOrWhiteSpace(config.RoomCode))
        {
            task.RemoteId = Guid.NewGuid().ToString();
            task.OwnerName = OwnName;
            await _taskService.UpdateAsync(task);
            await PushTaskAsync(task, "أنشأ المهمة");
        }

        QuickAddTitle = string.Empty;
        await LoadAsync();
    }

    [RelayCommand]
    private async Task EditTaskAsync(TaskItem task)
    {
        var config = _syncConfigService.Load();
        if (task.Id == 0)
        {
            // Another member's shared copy (ghost row, see MergeRemoteTasksAsync) — editable only in
            // RestrictedEdit mode; there's nothing local to save to, so it is only pushed.
            if (config.SharingMode != TaskSharingMode.RestrictedEdit)
                return;

            var remoteDialogVm = new TaskEditDialogViewModel("تعديل المهمة", Projects, Folders, task);
            var remoteResult = await DialogHost.Show(new TaskEditDialog { DataContext = remoteDialogVm }, "RootDialog");
            if (remoteResult is not true || string.IsNullOrWhiteSpace(remoteDialogVm.Title)) return;

            remoteDialogVm.ApplyTo(task);
            await PushTaskAsync(task, "عدّل بيانات المهمة");
            RefreshView();
            return;
        }

        await ReloadProjectsAsync();
        await ReloadFoldersAsync();

        var dialogVm = new TaskEditDialogViewModel("تعديل المهمة", Projects, Folders, task);
        var result = await DialogHost.Show(new TaskEditDialog { DataContext = dialogVm }, "RootDialog");
        if (result is not true || string.IsNullOrWhiteSpace(dialogVm.Title)) return;

        dialogVm.ApplyTo(task);
        // A subtask counts as removed when its id is no longer among the dialog's saved ids.
        // Removals are handled before the edits are applied.
        var existingIds = dialogVm.SubTasks.Where(s => s.Id != 0).Select(s => s.Id).ToHashSet();
        foreach (var removed in task.SubTasks.Where(s => !existingIds.Contains(s.Id)).ToList())
        {
            task.SubTasks.Remove(removed);
            if (removed.Id != 0)
                await _taskService.DeleteSubTaskAsync(removed.Id);
        }
        foreach (var edited in dialogVm.SubTasks)
        {
            // New subtasks (Id 0) are only written to the store. The in-memory list picks them up
            // through the LoadAsync at the end.
            if (edited.Id == 0)
                await _taskService.AddSubTaskAsync(task.Id, edited.Title);
            else
            {
                // First requires every saved id from the dialog to exist in task.SubTasks, because
                // the dialog was built from this task.
                var subTask = task.SubTasks.First(s => s.Id == edited.Id);
                subTask.Title = edited.Title;
                subTask.IsCompleted = edited.IsCompleted;
                await _taskService.SetSubTaskCompletedAsync(edited.Id, edited.IsCompleted);
            }
        }

        await _taskService.UpdateAsync(task);
        await PushTaskAsync(task, "عدّل بيانات المهمة");
        await LoadAsync();
    }

    [RelayCommand]
    private async Task DeleteTaskAsync(TaskItem task)
    {
        var config = _syncConfigService.Load();
        // A ghost row can be deleted only in RestrictedEdit mode. Then only the shared copy is
        // removed, along with the row.
        if (task.Id == 0 && config.SharingMode != TaskSharingMode.RestrictedEdit) return;

        var confirmed = await DialogHost.Show(new ConfirmDialog("هل تريد حذف المهمة \"" + task.Title + "\"؟"), "RootDialog");
        if (confirmed is not true) return;

        if (task.Id != 0)
            await _taskService.DeleteAsync(task.Id);
        if (!string.IsNullOrWhiteSpace(task.RemoteId))
        {
            try
            {
                await _groupSyncService.DeleteTaskAsync(task.RemoteId);
            }
            catch
            {
                // Best effort: keep local delete even if online delete fails.
            }
        }
        Tasks.Remove(task);
        RefreshView();
        DataChanged?.Invoke();
    }

    // Concurrent executions are allowed so a quick second click isn't dropped while the first
    // save is still running.
    [RelayCommand(AllowConcurrentExecutions = true)]
    private async Task ToggleCompletedAsync(TaskItem task)
    {
        var config = _syncConfigService.Load();
        DebugLog($"ToggleCompletedAsync: task={task.Id} Remote={task.RemoteId} '{task.Title}' -> IsCompleted={task.IsCompleted}");
        // IsCompleted already holds the new value when this runs, as the log line shows. For a
        // read-only ghost row it is flipped back here.
        if (task.Id == 0 && config.SharingMode != TaskSharingMode.RestrictedEdit)
        {
            // Ghost row (read-only mode): undo the local-only toggle.
            task.IsCompleted = !task.IsCompleted;
            DebugLog("ToggleCompletedAsync: early return (ghost row, not fully shared)");
            return;
        }

        if (task.Id == 0)
        {
            // Another member's shared copy: nothing is stored locally, so only the shared copy is updated.
            await PushTaskAsync(task, task.IsCompleted ? "علّم المهمة مكتملة" : "أعاد فتح المهمة");
            RefreshView();
            DataChanged?.Invoke();
            return;
        }
        // A non-null result from SetCompletedAsync is an extra task, and it is added to the list
        // next to the toggled one.
        var clone = await _taskService.SetCompletedAsync(task.Id, task.IsCompleted);
        if (clone != null)
            Tasks.Add(clone);
        DebugLog($"ToggleCompletedAsync: SetCompletedAsync done, now IsCompleted={task.IsCompleted}, calling PushTaskAsync");
        await PushTaskAsync(task, task.IsCompleted ? "علّم المهمة مكتملة" : "أعاد فتح المهمة");
        RefreshView();
        DataChanged?.Invoke();
    }

    private async Task SetStatusAsync(TaskItem task, TaskState status)
    {
        var config = _syncConfigService.Load();
        DebugLog($"SetStatusAsync: task={task.Id} Remote={task.RemoteId} '{task.Title}' -> {status}");
        if (task.Id == 0 && config.SharingMode != TaskSharingMode.RestrictedEdit)
        {
            // A ghost row of another member's task is read-only outside RestrictedEdit mode.
            DebugLog("SetStatusAsync: early return (ghost row, not fully shared)");
            return;
        }

        task.Status = status;
        if (task.Id == 0)
        {
            // Another member's shared copy: only the shared copy is updated.
            await PushTaskAsync(task, StatusHistoryText(status));
            RefreshView();
            DataChanged?.Invoke();
            return;
        }
        await _taskService.UpdateAsync(task);
        DebugLog("SetStatusAsync: UpdateAsync done, calling PushTaskAsync");
        await PushTaskAsync(task, StatusHistoryText(status));
        RefreshView();
        DataChanged?.Invoke();
    }

    private static string StatusHistoryText(TaskState status) => status switch
    {
        TaskState.NotStarted => "غيّر الحالة إلى لم تبدأ",
        TaskState.InProgress => "غيّر الحالة إلى قيد التنفيذ",
        TaskState.Completed => "غيّر الحالة إلى مكتملة",
        _ => "غيّر حالة المهمة",
    };

    private static void DebugLog(string message)
    {
        try
        {
            // AppendAllText does not create the TaskManager directory. If it is missing, or the
            // write fails, the line is dropped.
            System.IO.File.AppendAllText(
                System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskManager", "realtime.log"),
                $"{DateTime.Now:HH:mm:ss.fff} [TasksVM] {message}{Environment.NewLine}");
        }
        catch
        {
        }
    }

    // See ToggleCompletedAsync above — same reason.
    [RelayCommand(AllowConcurrentExecutions = true)]
    private Task MarkNotStartedAsync(TaskItem task) => SetStatusAsync(task, TaskState.NotStarted);

    [RelayCommand(AllowConcurrentExecutions = true)]
    private Task MarkInProgressAsync(TaskItem task) => SetStatusAsync(task, TaskState.InProgress);

    [RelayCommand(AllowConcurrentExecutions = true)]
    private Task MarkCompletedAsync(TaskItem task) => SetStatusAsync(task, TaskState.Completed);

    [RelayCommand]
    private async Task ToggleSubTaskAsync(SubTask subTask)
    {
        await _taskService.SetSubTaskCompletedAsync(subTask.Id, subTask.IsCompleted);
    }

    [RelayCommand]
    private void SetFilter(TaskFilter filter) => CurrentFilter = filter;

    [RelayCommand]
    private void ToggleProjectFilter(Project? project)
    {
        // Picking the same instance again clears the filter. After a reload the instances differ,
        // so the project is selected again instead.
        ProjectFilter = ReferenceEquals(ProjectFilter, project) ? null : project;
    }

    // Clears the search text, the project filter and the smart filter.
    public void ShowAll()
    {
        SearchText = string.Empty;
        ProjectFilter = null;
        CurrentFilter = TaskFilter.All;
    }

    [RelayCommand]
    private void ToggleHideNotes() => HideNotes = !HideNotes;

    [RelayCommand]
    private void OpenTaskDetail(TaskItem task)
    {
        TaskDetailRequested?.Invoke(task);
    }

    [RelayCommand]
    private void SetViewMode(TaskViewMode mode) => CurrentViewMode = mode;

    [RelayCommand]
    private void CalendarPreviousMonth() => CalendarDisplayedMonth = CalendarDisplayedMonth.AddMonths(-1);

    [RelayCommand]
    private void CalendarNextMonth() => CalendarDisplayedMonth = CalendarDisplayedMonth.AddMonths(1);

    // The displayed month is always kept on its 1st day.
    [RelayCommand]
    private void CalendarGoToToday()
    {
        CalendarDisplayedMonth = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
        CalendarSelectedDate = DateTime.Today;
    }

    [RelayCommand]
    private void SelectCalendarDay(TaskCalendarDayCell cell) => CalendarSelectedDate = cell.Date;

    /// <summary>
    /// Every filter, sort or folder change rebuilds the list and all dependent views.
    /// </summary>
    partial void OnSearchTextChanged(string value) => RefreshView();
    partial void OnCurrentFilterChanged(TaskFilter value) => RefreshView();
    partial void OnSpecificDateFilterChanged(DateTime? value) => RefreshView();
    partial void OnCurrentSortChanged(TaskSortOption value) => RefreshView();
    partial void OnProjectFilterChanged(Project? value) => RefreshView();
    partial void OnHideNotesChanged(bool value) => RefreshView();
    partial void OnOpenedFolderChanged(Folder? value) => RefreshView();
    partial void OnCalendarDisplayedMonthChanged(DateTime value)
    {
        OnPropertyChanged(nameof(CalendarDisplayedMonthLabel));
        RebuildCalendarDays();
    }
    partial void OnCalendarSelectedDateChanged(DateTime value)
    {
        OnPropertyChanged(nameof(CalendarSelectedDateLabel));
        // Only the selected day's list is rebuilt. The month grid stays as it is.
        RefreshCalendarSelectedDay();
    }
}
