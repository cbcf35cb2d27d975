/*
 * Backs a single task's detail screen: it times work on the task, changes the task's status, and
 * shows and edits the task's content entries. Timing state lives in _activeEntry (the open time
 * entry, if any) and _accumulatedSeconds (time banked before a pause), with IsTracking and
 * IsPaused mirroring it for the view. Content entries are stored through TaskService. When data
 * sync is enabled, a room code is set and the task has a RemoteId, entries are also merged from
 * and pushed through GroupSyncService, and network failures are swallowed so local data still
 * shows. Saving, going back and renaming are left to whoever subscribes to the events.
 */
using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MaterialDesignThemes.Wpf;
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.Views.Dialogs;

namespace TaskManager.ViewModels;

public partial class TaskDetailViewModel : ObservableObject
{
    private readonly TaskService _taskService;
    private readonly TimeTrackingService _timeTrackingService;
    private readonly GroupSyncService _groupSyncService;
    private readonly SharedNotesConfigService _syncConfigService;
    private readonly UserSession _session;
    private readonly System.Windows.Threading.DispatcherTimer _tickTimer;
    /// <summary>
    /// Holds the open time entry whose StartedAt drives the live clock; it is null while paused or
    /// not tracking.
    /// </summary>
    private TimeEntry? _activeEntry;
    /// <summary>
    /// Seconds banked from runs before the latest pause; the display adds the live segment, so 90
    /// banked seconds plus an entry started 30 seconds ago shows 00:02:00.
    /// </summary>
    private double _accumulatedSeconds;

    /// <summary>
    /// Entries count as the user's own when their AuthorName equals this value, so the fallback
    /// name is used when nobody is signed in.
    /// </summary>
    private string OwnName => _session.CurrentUser?.Name ?? "مستخدم";

    public TaskItem Task { get; }
    public event Action? BackRequested;
    public event Func<Task>? SaveRequested;
    /// <summary>Asks the task list to rename the task (TasksViewModel.RenameTaskAsync).</summary>
    public event Func<string, Task>? RenameRequested;
    /// <summary>
    /// Computed, not stored, so it only refreshes through the change notifications raised when
    /// IsTracking or IsPaused change.
    /// </summary>
    public bool IsRunningNotPaused => IsTracking && !IsPaused;

    [ObservableProperty]
    private bool _isTracking;

    [ObservableProperty]
    private bool _isPaused;

    [ObservableProperty]
    private string _elapsedDisplay = "00:00:00";

    [ObservableProperty]
    private string _totalTrackedDisplay = "لم يُسجَّل أي وقت بعد";

    [ObservableProperty]
    private TaskContentEntry? _editingEntry;

    partial void OnIsTrackingChanged(bool value) => OnPropertyChanged(nameof(IsRunningNotPaused));
    partial void OnIsPausedChanged(bool value) => OnPropertyChanged(nameof(IsRunningNotPaused));

    public ObservableCollection<TaskEntryView> Entries { get; } = new();

    public TaskDetailViewModel(
        TaskService taskService,
        TimeTrackingService timeTrackingService,
        GroupSyncService groupSyncService,
        SharedNotesConfigService syncConfigService,
        UserSession session,
        TaskItem task)
    {
        _taskService = taskService;
        _timeTrackingService = timeTrackingService;
        _groupSyncService = groupSyncService;
        _syncConfigService = syncConfigService;
        _session = session;
        Task = task;

        // The timer ticks on the dispatcher thread each second and only redraws ElapsedDisplay; it
        // records no time itself.
        _tickTimer = new System.Windows.Threading.DispatcherTimer { Interval = TimeSpan.FromSeconds(1) };
        _tickTimer.Tick += (_, _) => UpdateElapsedDisplay();

        // Not awaited, so the constructor returns before the tracking state is restored.
        _ = LoadTrackingStateAsync();
    }

    private async Task LoadTrackingStateAsync()
    {
        // Id 0 is treated throughout as a task with nothing stored, so tracking stays off.
        if (Task.Id == 0) return;
        var entries = await _timeTrackingService.GetForTaskAsync(Task.Id);
        // An entry with no EndedAt is taken as the running session.
        _activeEntry = entries.FirstOrDefault(e => e.EndedAt == null);

        if (_activeEntry != null)
        {
            // Time banked before an earlier pause is added back, so a run that was resumed keeps
            // counting from its paused total.
            var paused = await _timeTrackingService.GetPausedSessionAsync(Task.Id);
            _accumulatedSeconds = paused?.AccumulatedSeconds ?? 0;
            IsTracking = true;
            _tickTimer.Start();
        }
        else
        {
            // With no open entry but a saved paused session, the paused state is restored without
            // starting the timer.
            var paused = await _timeTrackingService.GetPausedSessionAsync(Task.Id);
            if (paused != null)
            {
                _accumulatedSeconds = paused.AccumulatedSeconds;
                IsTracking = true;
                IsPaused = true;
            }
        }

        UpdateElapsedDisplay();
        UpdateTotalDisplay(entries);
    }

    [RelayCommand]
    private async Task StartWorkAsync()
    {
        if (IsTracking || Task.Id == 0) return;
        // A fresh start discards any banked time.
        _accumulatedSeconds = 0;
        _activeEntry = await _timeTrackingService.StartAsync(Task.Id);
        IsTracking = true;
        IsPaused = false;
        _tickTimer.Start();
        UpdateElapsedDisplay();
    }

    [RelayCommand]
    private async Task PauseWorkAsync()
    {
        if (!IsTracking || IsPaused || _activeEntry == null) return;
        // Banks the live segment before closing it; a segment started 45 seconds ago adds 45 to
        // the total.
        _accumulatedSeconds += (DateTime.Now - _activeEntry.StartedAt).TotalSeconds;
        await _timeTrackingService.StopAsync(_activeEntry.Id);
        // Persisting the total lets LoadTrackingStateAsync restore the paused state when the task
        // is reopened.
        await _timeTrackingService.SavePausedSessionAsync(Task.Id, _accumulatedSeconds);
        _tickTimer.Stop();
        _activeEntry = null;
        IsPaused = true;
        UpdateElapsedDisplay();

        var entries = await _timeTrackingService.GetForTaskAsync(Task.Id);
        UpdateTotalDisplay(entries);
    }

    [RelayCommand]
    private async Task RestartWorkAsync()
    {
        // Restart closes any open entry and drops the banked time, but already closed entries
        // still count toward the total.
        if (!IsTracking || Task.Id == 0) return;
        if (_activeEntry != null)
            await _timeTrackingService.StopAsync(_activeEntry.Id);
        await _timeTrackingService.ClearPausedSessionAsync(Task.Id);

        _accumulatedSeconds = 0;
        _activeEntry = await _timeTrackingService.StartAsync(Task.Id);
        IsPaused = false;
        _tickTimer.Start();
        UpdateElapsedDisplay();

        var entries = await _timeTrackingService.GetForTaskAsync(Task.Id);
        UpdateTotalDisplay(entries);
    }

    [RelayCommand]
    private async Task ResumeWorkAsync()
    {
        if (!IsTracking || !IsPaused || Task.Id == 0) return;
        // Banked time is kept; the new entry counts from now on top of it.
        _activeEntry = await _timeTrackingService.StartAsync(Task.Id);
        IsPaused = false;
        _tickTimer.Start();
        UpdateElapsedDisplay();
    }

    [RelayCommand]
    private async Task StopWorkAsync()
    {
        if (!IsTracking) return;
        if (_activeEntry != null)
            await _timeTrackingService.StopAsync(_activeEntry.Id);
        // Clearing the paused session stops a later reload from bringing back a paused state.
        await _timeTrackingService.ClearPausedSessionAsync(Task.Id);

        _tickTimer.Stop();
        IsTracking = false;
        IsPaused = false;
        _activeEntry = null;
        _accumulatedSeconds = 0;
        ElapsedDisplay = "00:00:00";

        var entries = await _timeTrackingService.GetForTaskAsync(Task.Id);
        UpdateTotalDisplay(entries);
    }

    private void UpdateElapsedDisplay()
    {
        var total = _accumulatedSeconds + (_activeEntry != null
            ? (DateTime.Now - _activeEntry.StartedAt).TotalSeconds
            : 0);
        var elapsed = TimeSpan.FromSeconds(total);
        // Whole hours, so a day or more shows as 24 hours and up.
        ElapsedDisplay = $"{(int)elapsed.TotalHours:00}:{elapsed:mm\\:ss}";
    }

    private void UpdateTotalDisplay(List<TimeEntry> entries)
    {
        // Only closed entries count, so the running segment appears in the total only after a
        // pause, restart or stop.
        var totalSeconds = entries
            .Where(e => e.EndedAt != null)
            .Sum(e => (e.EndedAt!.Value - e.StartedAt).TotalSeconds);

        TotalTrackedDisplay = totalSeconds <= 0
            ? "لم يُسجَّل أي وقت بعد"
            : $"الوقت المستغرق: {TimeTrackingService.FormatDuration(TimeSpan.FromSeconds(totalSeconds))}";
    }

    [RelayCommand(AllowConcurrentExecutions = true)]
    private async Task CycleStatusAsync()
    {
        // Cycles NotStarted to InProgress to Completed; Completed and any other state go back to
        // NotStarted.
        var next = Task.Status switch
        {
            TaskState.NotStarted => TaskState.InProgress,
            TaskState.InProgress => TaskState.Completed,
            _ => TaskState.NotStarted
        };
        await SetStatusAsync(next);
    }

    [RelayCommand(AllowConcurrentExecutions = true)]
    private async Task SetStatusAsync(TaskState status)
    {
        // The in-memory task changes first and Task itself is re-announced so bindings reread it;
        // storage is updated only for a stored task.
        Task.Status = status;
        OnPropertyChanged(nameof(Task));
        if (Task.Id != 0)
            await _taskService.SetStatusAsync(Task.Id, status);
    }

    [RelayCommand]
    private async Task BackAsync()
    {
        if (SaveRequested != null)
        {
            // Each handler is awaited in turn, because awaiting a multicast Func<Task> directly
            // would wait only for the last handler's task.
            foreach (Func<Task> handler in SaveRequested.GetInvocationList())
                await handler();
        }
        // Only the display timer stops; an open time entry stays open in storage and is picked up
        // again on the next load.
        _tickTimer.Stop();
        BackRequested?.Invoke();
    }

    /// <summary>A blank title is not saved, as in the task dialog.</summary>
    [RelayCommand]
    private async Task RenameAsync(string title)
    {
        // Blank titles are ignored, and others are trimmed before handlers see them.
        if (!string.IsNullOrWhiteSpace(title) && RenameRequested != null)
            await RenameRequested(title.Trim());
    }

    public async Task SaveContentSummaryAsync(string? contentSummary, bool useChatContentForSummary)
    {
        if (Task.Id == 0) return;
        await _taskService.SetContentSummaryAsync(Task.Id, contentSummary, useChatContentForSummary);
        // The service receives the summary as given, while the in-memory copy stores blank text as
        // null and trims the rest.
        Task.ContentSummary = string.IsNullOrWhiteSpace(contentSummary) ? null : contentSummary.Trim();
        Task.UseChatContentForSummary = useChatContentForSummary;
        OnPropertyChanged(nameof(Task));
    }

    public event Action<string>? EditContentRequested;

    public async Task LoadEntriesAsync()
    {
        var local = await _taskService.GetContentEntriesAsync(Task.Id);
        var config = _syncConfigService.Load();

        if (config.DataSyncEnabled
            && !string.IsNullOrWhiteSpace(config.RoomCode)
            && !string.IsNullOrWhiteSpace(Task.RemoteId))
        {
            try
            {
                var remote = await _groupSyncService.GetTaskEntriesAsync(Task.RemoteId!, config.RoomCode.Trim());
                // Remote entries whose RemoteId is already stored locally are skipped; new ones
                // are saved locally and appended, so repeated loads do not duplicate them.
                var knownRemoteIds = local.Select(e => e.RemoteId).ToHashSet();
                foreach (var dto in remote.Where(d => !knownRemoteIds.Contains(d.RemoteId)))
                {
                    var entry = new TaskContentEntry
                    {
                        TaskId = Task.Id,
                        RemoteId = dto.RemoteId,
                        AuthorName = dto.AuthorName,
                        ContentXaml = dto.ContentXaml,
                        CreatedAt = dto.CreatedAt
                    };
                    await _taskService.AddRemoteContentEntryAsync(entry);
                    local.Add(entry);
                }
            }
            catch
            {
                // بدون اتصال أو غرفة غير صالحة: تُعرض المحلية فقط
            }
        }

        var ownPicture = _session.CurrentUser?.ProfilePicturePath;
        Entries.Clear();
        // Sorting by CreatedAt interleaves merged remote entries with local ones; the signed-in
        // user's picture is passed to every view along with whether the entry is their own.
        foreach (var entry in local.OrderBy(e => e.CreatedAt))
            Entries.Add(new TaskEntryView(entry, entry.AuthorName == OwnName, ownPicture));
    }

    public async Task SendOrUpdateEntryAsync(string xaml)
    {
        var config = _syncConfigService.Load();
        // Same sync condition as LoadEntriesAsync uses for pulling entries.
        bool roomActive = config.DataSyncEnabled
            && !string.IsNullOrWhiteSpace(config.RoomCode)
            && !string.IsNullOrWhiteSpace(Task.RemoteId);

        var editing = EditingEntry;
        if (editing != null)
        {
            // The local update happens first and edit mode ends before the push, so a failed push
            // leaves the edit stored locally.
            await _taskService.UpdateContentEntryAsync(editing.Id, xaml);
            EditingEntry = null;
            if (roomActive)
            {
                try { await _groupSyncService.UpdateTaskEntryAsync(editing.RemoteId, xaml); }
                catch { /* سيُعرض التعديل المحلي فقط */ }
            }
        }
        else
        {
            // The pushed copy reuses the local entry's RemoteId, so a later pull recognises it and
            // does not add it twice.
            var entry = await _taskService.AddContentEntryAsync(Task.Id, OwnName, xaml);
            if (roomActive)
            {
                try
                {
                    await _groupSyncService.PushTaskEntryAsync(new TaskEntryDto
                    {
                        RemoteId = entry.RemoteId,
                        RemoteTaskId = Task.RemoteId!,
                        RoomCode = config.RoomCode.Trim(),
                        AuthorName = entry.AuthorName,
                        ContentXaml = entry.ContentXaml,
                        CreatedAt = entry.CreatedAt
                    });
                }
                catch { /* تبقى الرسالة محلية */ }
            }
        }

        // Reloading rebuilds Entries from storage and pulls any new remote entries as well.
        await LoadEntriesAsync();
    }

    [RelayCommand]
    private void EditEntry(TaskEntryView view)
    {
        if (!view.CanEdit) return;
        EditingEntry = view.Entry;
        // The editor receives the entry's current content; while EditingEntry is set, the next
        // send updates that entry instead of adding one.
        EditContentRequested?.Invoke(view.ContentXaml);
    }

    [RelayCommand]
    private void CancelEdit()
    {
        EditingEntry = null;
    }

    [RelayCommand]
    private async Task DeleteEntryAsync(TaskEntryView view)
    {
        if (!view.CanDelete) return;
        var result = await DialogHost.Show(
            new ConfirmDialog("سيُحذف أثر هذه الرسالة نهائياً، ولا يمكن التراجع عن ذلك. متابعة؟"),
            "RootDialog");
        // Only an explicit true result continues; a dismissed dialog returns something else and
        // aborts.
        if (result is not true) return;

        await _taskService.DeleteContentEntryAsync(view.Entry.Id);

        var config = _syncConfigService.Load();
        // Remote deletion is tried only when sync is enabled with a room code, after the local row
        // is already gone.
        if (config.DataSyncEnabled && !string.IsNullOrWhiteSpace(config.RoomCode))
        {
            try { await _groupSyncService.DeleteTaskEntryAsync(view.Entry.RemoteId); }
            catch { /* الحذف المحلي تم بالفعل */ }
        }

        // Leaves edit mode if the deleted entry was being edited, so the next send does not update
        // a removed row.
        if (ReferenceEquals(EditingEntry, view.Entry))
            EditingEntry = null;
        // The view is removed directly instead of reloading all entries.
        Entries.Remove(view);
    }

    [RelayCommand]
    private void CopyEntry(TaskEntryView view)
    {
        try
        {
            // The rich content is reduced to plain text; empty text leaves the clipboard untouched
            // and any failure is ignored.
            var doc = Services.TaskContentPdfRenderer.ParseRichContent(view.ContentXaml);
            var text = doc == null ? string.Empty : Services.TaskContentPdfRenderer.GetPlainText(doc);
            if (!string.IsNullOrEmpty(text))
                System.Windows.Clipboard.SetText(text);
        }
        catch
        {
            // تجاهل: نسخ النص غير ضروري للعمل الأساسي
        }
    }
}
