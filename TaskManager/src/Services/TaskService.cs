/*
 * Manages the signed-in user's tasks, subtasks, chat entries and reminders through AppDbContext.
 * Most queries filter by the session's user id. Most task edits set SyncDirty, save, and then call
 * DataSyncEngine.RequestSync. A task whose folder has a linked directory on disk also gets a small
 * JSON file named after its title; that file is kept in step on add, on title or folder changes,
 * and on delete. Chat entries live in their own rows, and after each entry change they are merged
 * again into the task's RichContentXaml.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using System.Windows;
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public class TaskService
{
    /// <summary>
    /// Extension of the per-task file written into a folder's linked directory; UniqueTaskFilePath
    /// counts only files with this extension as taken names.
    /// </summary>
    public const string TaskFileExtension = ".tmge";

    private readonly AppDbContext _db;
    private readonly UserSession _session;
    private readonly TrashService _trash;
    private readonly DataSyncEngine _sync;

    public TaskService(AppDbContext db, UserSession session, TrashService trash, DataSyncEngine sync)
    {
        _db = db;
        _session = session;
        _trash = trash;
        _sync = sync;
    }

    /// <summary>
    /// Incomplete tasks sort first because false orders before true, then by due date; project,
    /// folder and subtasks are loaded with each task.
    /// </summary>
    public async Task<List<TaskItem>> GetAllAsync()
    {
        var userId = _session.RequireUserId();
        return await _db.Tasks
            .Where(t => t.UserId == userId)
            .Include(t => t.Project)
            .Include(t => t.Folder)
            .Include(t => t.SubTasks)
            .OrderBy(t => t.IsCompleted)
            .ThenBy(t => t.DueDate)
            .ToListAsync();
    }

    /// <summary>
    /// Drops all tracked entities so the next load reflects rows created/deleted by a
    /// different connection instead of handing back the stale identity-mapped objects.
    /// </summary>
    public void RefreshTrackedData()
    {
        _db.ChangeTracker.Clear();
    }

    /// <summary>
    /// The first save assigns task.Id, which SyncLinkedFileAsync writes into the file, so the order
    /// matters; the second save runs only if the file sync changed LinkedFilePath.
    /// </summary>
    public async Task<TaskItem> AddAsync(TaskItem task)
    {
        task.UserId = _session.RequireUserId();
        // A SyncUid that is already set is kept; only a missing one gets a new GUID.
        task.SyncUid ??= Guid.NewGuid().ToString();
        task.SyncDirty = true;
        _db.Tasks.Add(task);
        await _db.SaveChangesResilientlyAsync();
        await SyncLinkedFileAsync(task);
        if (_db.Entry(task).Property(t => t.LinkedFilePath).IsModified)
            await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
        return task;
    }

    public async Task UpdateAsync(TaskItem task)
    {
        // A detached task is attached with every property marked modified, so the Title and
        // FolderId checks below pass and the linked file is always re-synced. A tracked task
        // re-syncs only when either value differs from its tracked original.
        var entry = _db.Entry(task);
        if (entry.State == EntityState.Detached)
        {
            _db.Tasks.Attach(task);
            entry.State = EntityState.Modified;
        }

        if (entry.Property(t => t.Title).IsModified || entry.Property(t => t.FolderId).IsModified)
            await SyncLinkedFileAsync(task);

        // Set after the file sync so one save persists both the flag and any new LinkedFilePath.
        task.SyncDirty = true;
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    public async Task<TaskItem?> GetByIdAsync(int taskId)
    {
        var userId = _session.RequireUserId();
        return await _db.Tasks.FirstOrDefaultAsync(t => t.Id == taskId && t.UserId == userId);
    }

    public async Task DeleteAsync(int taskId)
    {
        var userId = _session.RequireUserId();
        var task = await _db.Tasks.FirstOrDefaultAsync(t => t.Id == taskId && t.UserId == userId);
        if (task != null)
        {
            // Subtasks are loaded before staging so the trash copy includes them.
            await _db.Entry(task).Collection(t => t.SubTasks).LoadAsync();
            _trash.Stage("task", task.Title, task);
            // Removing the linked file; a failure here must not block removal.
            if (!string.IsNullOrEmpty(task.LinkedFilePath))
            {
                // IO and access errors are swallowed so the database row is still removed.
                try { if (File.Exists(task.LinkedFilePath)) File.Delete(task.LinkedFilePath); }
                catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { }
            }
            _db.Tasks.Remove(task);
            await _db.SaveChangesResilientlyAsync();
            _sync.RequestSync();
        }
    }

    /// <summary>
    /// Returns null when the task has no folder, the folder is not this user's, it has no linked
    /// path, or that directory does not exist; SyncLinkedFileAsync then removes any existing file.
    /// </summary>
    private async Task<string?> LinkedDirectoryAsync(int? folderId, int userId)
    {
        if (folderId is not { } id) return null;
        var folder = await _db.Folders.FirstOrDefaultAsync(f => f.Id == id && f.UserId == userId);
        var path = folder?.LinkedPath;
        return string.IsNullOrEmpty(path) || !Directory.Exists(path) ? null : path;
    }

    /// <summary>
    /// Each invalid filename character becomes '_', then whitespace and trailing dots are trimmed;
    /// for example "Plan: Q1." becomes "Plan_ Q1". An empty result falls back to a fixed stem.
    /// </summary>
    private static string SanitizedStem(string title)
    {
        var invalid = Path.GetInvalidFileNameChars();
        var cleaned = new string(title.Select(ch => Array.IndexOf(invalid, ch) < 0 ? ch : '_')
            .ToArray()).Trim().TrimEnd('.');
        return cleaned.Length == 0 ? "مهمة" : cleaned;
    }

    private static string UniqueTaskFilePath(string directory, string title, string? currentPath)
    {
        var stem = SanitizedStem(title);
        // The task's own current file is excluded, so re-syncing an unchanged title keeps its name
        // instead of bumping to a numbered one. Names compare case-insensitively.
        var taken = Directory.EnumerateFiles(directory, "*" + TaskFileExtension)
            .Where(p => !string.Equals(p, currentPath, StringComparison.OrdinalIgnoreCase))
            .Select(Path.GetFileNameWithoutExtension!)
            .ToHashSet(StringComparer.CurrentCultureIgnoreCase);

        var candidate = stem;
        var counter = 2;
        // Collisions get a numeric suffix starting at 2: with "Report" and "Report (2)" taken, the
        // result is "Report (3)".
        while (taken.Contains(candidate))
        {
            candidate = $"{stem} ({counter})";
            counter++;
        }
        return Path.Combine(directory, candidate + TaskFileExtension);
    }

    /// <summary>
    /// Public route to the same sync. Like the private method, it only changes the tracked
    /// LinkedFilePath, so the caller must save afterwards.
    /// </summary>
    public Task EnsureLinkedFileAsync(TaskItem task) => SyncLinkedFileAsync(task);

    private async Task SyncLinkedFileAsync(TaskItem task)
    {
        var directory = await LinkedDirectoryAsync(task.FolderId, task.UserId);

        if (directory == null)
        {
            // Clears the path through the entry so the change is tracked; nothing is saved here.
            if (!string.IsNullOrEmpty(task.LinkedFilePath))
            {
                try { if (File.Exists(task.LinkedFilePath)) File.Delete(task.LinkedFilePath); }
                catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { }
                _db.Entry(task).Property(t => t.LinkedFilePath).CurrentValue = null;
            }
            return;
        }

        var target = UniqueTaskFilePath(directory, task.Title, task.LinkedFilePath);
        // Nothing to do when the computed name equals the stored path and the file still exists.
        if (string.Equals(target, task.LinkedFilePath, StringComparison.OrdinalIgnoreCase) && File.Exists(target))
            return;

        try
        {
            // The new file is written before the old one is deleted. If the write fails, the old
            // file and the stored path both stay as they were. The file holds only the task id.
            await File.WriteAllTextAsync(target, JsonSerializer.Serialize(new { TaskId = task.Id }));
            if (!string.IsNullOrEmpty(task.LinkedFilePath) &&
                !string.Equals(task.LinkedFilePath, target, StringComparison.OrdinalIgnoreCase) &&
                File.Exists(task.LinkedFilePath))
                File.Delete(task.LinkedFilePath);

            // Setting CurrentValue through the entry marks the property modified, which is what
            // AddAsync checks before its second save.
            _db.Entry(task).Property(t => t.LinkedFilePath).CurrentValue = target;
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            // The database stays the source of truth; the file is optional.
        }
    }

    public async Task<TaskItem?> SetCompletedAsync(int taskId, bool isCompleted)
    {
        var userId = _session.RequireUserId();
        var task = await _db.Tasks.FirstOrDefaultAsync(t => t.Id == taskId && t.UserId == userId);
        if (task == null) return null;

        task.IsCompleted = isCompleted;
        task.SyncDirty = true;
        TaskItem? nextOccurrence = null;

        // A next occurrence is created only when completing a task that has both a recurrence and
        // a due date. Unchecking later does not remove an occurrence created earlier.
        if (isCompleted && task.Recurrence != RecurrenceType.None && task.DueDate.HasValue)
        {
            var previousDue = task.DueDate.Value;
            // Monthly uses AddMonths, which clamps to the month's end, so January 31 becomes
            // February 28 or 29. Any other recurrence value keeps the same date.
            var newDue = task.Recurrence switch
            {
                RecurrenceType.Daily => task.DueDate.Value.AddDays(1),
                RecurrenceType.Weekly => task.DueDate.Value.AddDays(7),
                RecurrenceType.Monthly => task.DueDate.Value.AddMonths(1),
                _ => task.DueDate.Value
            };

            // Only the listed fields are copied; the rest keep TaskItem's defaults.
            nextOccurrence = new TaskItem
            {
                UserId = userId,
                Title = task.Title,
                Description = task.Description,
                DueDate = newDue,
                Priority = task.Priority,
                Tags = task.Tags,
                Recurrence = task.Recurrence,
                ReminderAt = task.ReminderAt?.AddTicks(newDue.Ticks - previousDue.Ticks)
            };
            nextOccurrence.SyncUid = Guid.NewGuid().ToString();
            nextOccurrence.SyncDirty = true;
            _db.Tasks.Add(nextOccurrence);
        }

        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
        // Null means either that no occurrence was created or that the task was not found.
        return nextOccurrence;
    }

    public async Task<TaskItem?> SetStatusAsync(int taskId, TaskState status)
    {
        var userId = _session.RequireUserId();
        var task = await _db.Tasks.FirstOrDefaultAsync(t => t.Id == taskId && t.UserId == userId);
        if (task == null) return null;

        task.Status = status;
        task.SyncDirty = true;
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
        return task;
    }

    public async Task SetRichContentAsync(int taskId, string? xaml)
    {
        var userId = _session.RequireUserId();
        var task = await _db.Tasks.FirstOrDefaultAsync(t => t.Id == taskId && t.UserId == userId);
        if (task == null) return;
        task.RichContentXaml = xaml;
        task.SyncDirty = true;
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    public async Task SetContentSummaryAsync(int taskId, string? contentSummary, bool useChatContentForSummary)
    {
        var userId = _session.RequireUserId();
        var task = await _db.Tasks.FirstOrDefaultAsync(t => t.Id == taskId && t.UserId == userId);
        if (task == null) return;
        // A blank summary is stored as null; any other value is trimmed.
        task.ContentSummary = string.IsNullOrWhiteSpace(contentSummary) ? null : contentSummary.Trim();
        task.UseChatContentForSummary = useChatContentForSummary;
        task.SyncDirty = true;
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    // ---- Conversation entries (chat) -------------------------------------

    public async Task<List<TaskContentEntry>> GetContentEntriesAsync(int taskId)
    {
        return await _db.TaskContentEntries
            .Where(e => e.TaskId == taskId)
            .OrderBy(e => e.CreatedAt)
            .ToListAsync();
    }

    public async Task<TaskContentEntry> AddContentEntryAsync(int taskId, string authorName, string contentXaml)
    {
        // Its own id from the start, as other synced rows get theirs, so the room can store, edit
        // and delete it.
        var entry = new TaskContentEntry { TaskId = taskId, RemoteId = Guid.NewGuid().ToString(), AuthorName = authorName, ContentXaml = contentXaml };
        _db.TaskContentEntries.Add(entry);
        await _db.SaveChangesResilientlyAsync();
        await RefreshCombinedContentAsync(taskId);
        return entry;
    }

    /// <summary>
    /// Persists a chat entry that arrived from another client,
    /// then brings the combined RichContentXaml snapshot up to date.
    /// </summary>
    public async Task AddRemoteContentEntryAsync(TaskContentEntry entry)
    {
        _db.TaskContentEntries.Add(entry);
        await _db.SaveChangesResilientlyAsync();
        await RefreshCombinedContentAsync(entry.TaskId);
    }

    public async Task UpdateContentEntryAsync(int entryId, string contentXaml)
    {
        var entry = await _db.TaskContentEntries.FindAsync(entryId);
        if (entry == null) return;
        entry.ContentXaml = contentXaml;
        await _db.SaveChangesResilientlyAsync();
        await RefreshCombinedContentAsync(entry.TaskId);
    }

    public async Task DeleteContentEntryAsync(int entryId)
    {
        var entry = await _db.TaskContentEntries.FindAsync(entryId);
        if (entry == null) return;
        int taskId = entry.TaskId;
        _db.TaskContentEntries.Remove(entry);
        await _db.SaveChangesResilientlyAsync();
        await RefreshCombinedContentAsync(taskId);
    }

    /// <summary>
    /// RichContentXaml is a derived snapshot rebuilt from all entries in CreatedAt order. A value
    /// written by SetRichContentAsync is replaced at the next entry change. If the task does not
    /// belong to the session user, the entry is saved but the snapshot is not rebuilt.
    /// </summary>
    private async Task RefreshCombinedContentAsync(int taskId)
    {
        var userId = _session.RequireUserId();
        var task = await _db.Tasks.FirstOrDefaultAsync(t => t.Id == taskId && t.UserId == userId);
        if (task == null) return;
        var entries = await _db.TaskContentEntries
            .Where(e => e.TaskId == taskId).OrderBy(e => e.CreatedAt).ToListAsync();
        var doc = TaskContentPdfRenderer.BuildCombinedDocument(entries, false);
        using var stream = new MemoryStream();
        // The combined FlowDocument is serialized through a WPF TextRange in XAML format and
        // decoded as UTF-8.
        new System.Windows.Documents.TextRange(doc.ContentStart, doc.ContentEnd)
            .Save(stream, DataFormats.Xaml);
        task.RichContentXaml = Encoding.UTF8.GetString(stream.ToArray());
        task.SyncDirty = true;
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    // ---- Sub-tasks ---------------------------------------------------------

    public async Task AddSubTaskAsync(int taskId, string title)
    {
        var task = await _db.Tasks.FindAsync(taskId);
        if (task == null) return;
        var subTask = new SubTask { Title = title, TaskItemId = taskId };
        _db.SubTasks.Add(subTask);
        // The subtask has no dirty flag of its own here, so the parent task is marked through
        // MarkSyncDirty.
        _db.MarkSyncDirty(task);
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    public async Task SetSubTaskCompletedAsync(int subTaskId, bool isCompleted)
    {
        var subTask = await _db.SubTasks.FindAsync(subTaskId);
        if (subTask == null) return;
        subTask.IsCompleted = isCompleted;
        await DirtyParentTaskAsync(subTask.TaskItemId);
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    public async Task DeleteSubTaskAsync(int subTaskId)
    {
        var subTask = await _db.SubTasks.FindAsync(subTaskId);
        if (subTask == null) return;
        // The subtask is staged before removal; its TaskItemId is still readable in memory after
        // Remove, so the parent can be marked afterwards.
        _trash.Stage("subtask", subTask.Title, subTask);
        _db.SubTasks.Remove(subTask);
        await DirtyParentTaskAsync(subTask.TaskItemId);
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    private async Task DirtyParentTaskAsync(int taskItemId)
    {
        var task = await _db.Tasks.FindAsync(taskItemId);
        if (task != null) _db.MarkSyncDirty(task);
    }

    // ---- Reminders ---------------------------------------------------------

    public async Task<List<TaskItem>> GetDueRemindersAsync(DateTime now)
    {
        // Reads CurrentUser directly, so with no signed-in user the result is an empty list.
        var userId = _session.CurrentUser?.Id;
        if (userId == null) return new List<TaskItem>();
        // A task is due when its reminder time has passed, the reminder has not fired yet, and the
        // task is still open.
        return await _db.Tasks
            .Where(t => t.UserId == userId
                        && !t.ReminderFired
                        && t.ReminderAt != null
                        && t.ReminderAt <= now
                        && !t.IsCompleted)
            .ToListAsync();
    }

    /// <summary>
    /// Sets only the local flag, so SyncDirty is not touched and no sync is requested.
    /// </summary>
    public async Task MarkReminderFiredAsync(int taskId)
    {
        var task = await _db.Tasks.FindAsync(taskId);
        if (task == null) return;
        task.ReminderFired = true;
        await _db.SaveChangesResilientlyAsync();
    }

    public async Task SnoozeReminderAsync(int taskId, int minutes)
    {
        var task = await _db.Tasks.FindAsync(taskId);
        if (task == null) return;
        // Snoozing counts from the current local time, not from the old reminder: 10 minutes at
        // 14:05 gives 14:15. Clearing ReminderFired lets GetDueRemindersAsync return the task
        // again once that time passes.
        task.ReminderAt = DateTime.Now.AddMinutes(minutes);
        task.ReminderFired = false;
        await _db.SaveChangesResilientlyAsync();
    }
}
