/*
 * Synchronises folders, tasks, sticky notes, time entries, paused time sessions and file records
 * between the local database and a remote service. A full run looks up the signed-in user, issues
 * a token for that user, pushes the local rows and then pulls the server's snapshot back. Each row
 * is linked across both sides by a string uid. A push gives a new GUID to a row that has none and
 * saves it only once the create call succeeds; a pull turns foreign-key uids back into local ids
 * by lookups in the local tables. Tables run in a fixed order, so that rows a table points at are
 * handled before it. Push failures are caught per row and reported through the Error event instead
 * of stopping the run.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services
{
    public partial class DataSyncEngine
    {
        /// <summary>
        /// Keys are lower case, and StatusToInt lowers its input before the lookup, so
        /// "In_Progress" finds 2. StatusToInt turns a sticky note's string status into the number
        /// sent to the server.
        /// </summary>
        private static readonly Dictionary<string, int> _statusMap = new()
        {
            { "none", 0 }, { "to_do", 1 }, { "in_progress", 2 }, { "waiting", 3 },
            { "review", 4 }, { "done", 5 }, { "cancelled", 6 }
        };

        private static readonly Dictionary<int, string> _reverseStatusMap = _statusMap.ToDictionary(k => k.Value, k => k.Key);

        private static readonly Dictionary<string, int> _priorityMap = new()
        {
            { "low", 0 }, { "medium", 1 }, { "high", 2 }
        };

        private static readonly Dictionary<string, int> _taskTypeMap = new()
        {
            { "general", 0 }, { "bug", 1 }, { "scrum", 2 }, { "vote", 3 }, { "event", 4 }
        };

        private static string? MapStatus(string? status) => status != null && _statusMap.TryGetValue(status.ToLowerInvariant(), out var v) ? _reverseStatusMap.GetValueOrDefault(v, "none") : null;
        /// <summary>
        /// Null or an unlisted name gives 0. For example, a sticky note in "Normal" state is
        /// lowered to "normal", which is not a key, so it is pushed as 0. applyStickyNoteAsync
        /// later maps 0 back to "Normal".
        /// </summary>
        private static int StatusToInt(string? status) => status != null && _statusMap.TryGetValue(status.ToLowerInvariant(), out var v) ? v : 0;
        private static int PriorityToInt(string? priority) => priority != null && _priorityMap.TryGetValue(priority.ToLowerInvariant(), out var v) ? v : 1;
        private static int TaskTypeToInt(string? taskType) => taskType != null && _taskTypeMap.TryGetValue(taskType.ToLowerInvariant(), out var v) ? v : 0;

        private readonly SynchronizationClient _client;
        private readonly IDatabaseService _database;
        private readonly SyncConfiguration _config;

        public event Action<string>? StatusChanged; // "Push", "Pull", "Done"
        /// <summary>
        /// Raised by tryAsync with any exception a push call throws. The run then carries on with
        /// the next row.
        /// </summary>
        public event Action<Exception>? Error;

        public string SyncMode { get; set; } = "Push"; // "Push" or "Pull"

        public DataSyncEngine(SynchronizationClient client, IDatabaseService database, SyncConfiguration config)
        {
            _client = client;
            _database = database;
            _config = config;
        }

        // Public: push user intent immediately
        public async Task PushProfileAsync(bool quiet = false)
        {
            var p = await _database.GetProfileAsync();
            if (p == null) return;
        }

        /// <summary>
        /// Returns at once unless the client reports sync as configured and the configuration
        /// enables it. Push runs before pull, so local changes are sent before the server's copy is
        /// applied locally. The Push status is raised whatever quiet is; Pull and Done are raised
        /// only when quiet is false.
        /// </summary>
        public async Task FullSyncAsync(bool quiet = false)
        {
            if (_client.SyncConfigured == false || _config.SyncEnabled == false) return;

            // The current user is read without a token. A null answer ends the run before anything
            // is pushed.
            var up = await _client.GetJwtUserAsync<dynamic>("users/me", null, null);
            if (up == null) return;

            // The response is dynamic, so a missing data.id or a value that can't be cast to int
            // throws here at run time. The id then feeds IssueJWT and the UserId of every pushed
            // row.
            int userId = (int)up.data.id;
            var token = _client.IssueJWT(userId);

            StatusChanged?.Invoke("Push");
            await pushAllAsync(userId, token);

            if (!quiet)
                StatusChanged?.Invoke("Pull");

            await pullAllAsync(userId, token);

            if (!quiet)
                StatusChanged?.Invoke("Done");
        }

        /// <summary>
        /// Pushes six tables in a fixed order: folders, tasks, sticky notes, time entries, paused
        /// sessions, files. Each table is read into memory through a short-lived context that is
        /// disposed before any network call. Each row is then sent one at a time and saved back
        /// through the database service, not through that context.
        /// </summary>
        private async Task pushAllAsync(int userId, string token)
        {
            // 1. Folders (roots first; children second)
            List<Folder> folders;
            using (var db = _database.CreateDbContext())
            {
                // Only Normal folders are pushed. A folder's ParentFolderId is turned into the
                // parent's uid by a database read, so a parent that got a new uid earlier in this
                // loop is found only once its UpdateFolderAsync has run.
                folders = await db.Folders.Where(f => f.Status == "Normal").OrderBy(f => f.ParentFolderId).ToListAsync();
            }

            foreach (var f in folders)
            {
                // A row with no uid has never reached the server, so it gets a create. A row with
                // a uid gets an update keyed by that uid. The new GUID sits only on the in-memory
                // row until it is saved further down.
                bool isNew = string.IsNullOrEmpty(f.SyncUid);
                if (isNew)
                    f.SyncUid = Guid.NewGuid().ToString();

                var dto = new FolderSyncDto
                {
                    Id = f.SyncUid,
                    Name = f.Name,
                    Description = f.Description,
                    Status = f.Status,
                    UserId = userId,
                    ParentFolderId = f.ParentFolderId != null ? await _database.GetFolderSyncUidByIdAsync(f.ParentFolderId.Value) : null,
                };

                var pushed = await tryAsync(async () =>
                {
                    if (isNew)
                    {
                        await _client.CreateAsync("folders", dto, token);
                    }
                    else
                    {
                        // For an update, the uid goes as the key argument and the body carries no
                        // Id.
                        dto.Id = null;
                        await _client.UpdateAsync("folders", f.SyncUid, dto, token);
                    }
                });

                // A create that failed keeps no SyncUid, so the next run creates the row again.
                if (isNew && !pushed)
                    continue;
                // This is reached after any successful push, and also after a failed update, whose
                // row already had a saved uid. Saving the new uid here is what makes the next run
                // send an update instead of a second create.
                await _database.UpdateFolderAsync(f);
                // Raised once per saved row, so a table with five saved rows raises five
                // notifications.
                await _database.NotifySyncTableChangedAsync("folders");
            }

            // 2. Tasks
            List<TaskItem> tasks;
            using (var db = _database.CreateDbContext())
            {
                // Only tasks whose Status is 0 are pushed. Their FolderId is turned into a folder
                // uid, which step 1 saved for each folder it created successfully.
                tasks = await db.Tasks.Where(t => t.Status == 0).OrderBy(t => t.FolderId).ToListAsync();
            }

            foreach (var t in tasks)
            {
                bool isNew = string.IsNullOrEmpty(t.SyncUid);
                if (isNew)
                    t.SyncUid = Guid.NewGuid().ToString();

                // Deadline, Reminder and Hold go as Unix seconds: milliseconds divided by 1000
                // with integer division, so 2999 ms after the epoch becomes 2. new
                // DateTimeOffset(DateTime) takes its offset from the DateTime's Kind, and an
                // Unspecified value is treated as local time. LastOpenDt and LastPauseUtc go as
                // UTC strings from ToMSformat. A PomodoroActiveFlag of 1 becomes true; any other
                // value becomes false.
                var dto = new TaskSyncDto
                {
                    Id = t.SyncUid,
                    UserId = userId,
                    Title = t.Title,
                    Description = t.Description,
                    Note = t.Note,
                    Status = t.Status,
                    Priority = t.Priority,
                    Type = t.Type,
                    Location = t.Location,
                    Deadline = t.Deadline.HasValue ? new DateTimeOffset(t.Deadline.Value).ToUnixTimeMilliseconds() / 1000 : null,
                    Reminder = t.Reminder.HasValue ? new DateTimeOffset(t.Reminder.Value).ToUnixTimeMilliseconds() / 1000 : null,
                    Hold = t.Hold.HasValue ? new DateTimeOffset(t.Hold.Value).ToUnixTimeMilliseconds() / 1000 : null,
                    Link = t.Link,
                    AccumHours = t.AccumHours,
                    AccumMinutes = t.AccumMinutes,
                    AccumSeconds = t.AccumSeconds,
                    PausedTime = t.PausedTime,
                    PausedReason = t.PausedReason,
                    FolderId = t.FolderId != null ? await _database.GetFolderSyncUidByIdAsync(t.FolderId.Value) : null,
                    PomodoroActiveFlag = t.PomodoroActiveFlag == 1 ? true : false,
                    PomodoroAccumSeconds = t.PomodoroAccumSeconds,
                    WorkType = t.WorkType,
                    PassFail = t.PassFail,
                    OpenCount = t.OpenCount,
                    ProofCount = t.ProofCount,
                    LastOpenDt = t.LastOpenDt.HasValue ? ToMSformat(new DateTimeOffset(t.LastOpenDt.Value)) : null,
                    LastPauseUtc = t.LastPauseUtc.HasValue ? ToMSformat(new DateTimeOffset(t.LastPauseUtc.Value)) : null,
                };

                var pushed = await tryAsync(async () =>
                {
                    if (isNew)
                    {
                        await _client.CreateAsync("tasks", dto, token);
                    }
                    else
                    {
                        dto.Id = null;
                        await _client.UpdateAsync("tasks", t.SyncUid, dto, token);
                    }
                });

                // As with folders, a failed create leaves the task unsaved and still without a
                // uid, so the next run creates it again.
                if (isNew && !pushed)
                    continue;
                await _database.UpdateTaskAsync(t);
                await _database.NotifySyncTableChangedAsync("tasks");
            }

            // 3. Sticky notes
            List<StickyNote> stickyNotes;
            using (var db = _database.CreateDbContext())
            {
                // Only Normal notes are pushed. TaskId is turned into the task's uid, which step 2
                // saved for each task it created successfully.
                stickyNotes = await db.StickyNotes.Where(s => s.Status == "Normal").OrderBy(s => s.Id).ToListAsync();
            }

            foreach (var sticky in stickyNotes)
            {
                bool isNew = string.IsNullOrEmpty(sticky.SyncUid);
                if (isNew)
                    sticky.SyncUid = Guid.NewGuid().ToString();

                // The note's string status is sent as a number through StatusToInt, and IsPinned
                // is sent as true only when it is exactly 1.
                var dto = new StickyNoteSyncDto
                {
                    Id = sticky.SyncUid,
                    UserId = userId,
                    Title = sticky.Title,
                    Description = sticky.Description,
                    Content = sticky.Content,
                    Status = StatusToInt(sticky.Status),
                    TaskId = sticky.TaskId != null ? await _database.GetTaskSyncUidByIdAsync(sticky.TaskId.Value) : null,
                    IsPinned = sticky.IsPinned == 1,
                };

                var pushed = await tryAsync(async () =>
                {
                    if (isNew)
                    {
                        await _client.CreateAsync("sticky-notes", dto, token);
                    }
                    else
                    {
                        dto.Id = null;
                        await _client.UpdateAsync("sticky-notes", sticky.SyncUid, dto, token);
                    }
                });

                if (isNew && !pushed)
                    continue;
                await _database.UpdateStickyNoteAsync(sticky);
                await _database.NotifySyncTableChangedAsync("sticky_notes");
            }

            // 4. Time entries
            List<TimeEntry> timeEntries;
            using (var db = _database.CreateDbContext())
            {
                // Every time entry is pushed, with no status filter, in Id order.
                timeEntries = await db.TimeEntries.OrderBy(t => t.Id).ToListAsync();
            }

            foreach (var entry in timeEntries)
            {
                bool isNew = string.IsNullOrEmpty(entry.SyncUid);
                if (isNew)
                    entry.SyncUid = Guid.NewGuid().ToString();

                // Date is sent as a date-only yyyy-MM-dd string. The start and end go through
                // ToMSformat, which converts to UTC and prints milliseconds with a literal Z, so a
                // local 14:30:05.250 at UTC+2 is sent as T12:30:05.250Z.
                var dto = new TimeEntrySyncDto
                {
                    Id = entry.SyncUid,
                    UserId = userId,
                    Date = entry.Date?.ToString("yyyy-MM-dd"),
                    StartDatetime = entry.StartDatetime.HasValue ? ToMSformat(new DateTimeOffset(entry.StartDatetime.Value)) : null,
                    EndDatetime = entry.EndDatetime.HasValue ? ToMSformat(new DateTimeOffset(entry.EndDatetime.Value)) : null,
                    PausedSeconds = entry.PausedSeconds,
                    WorkSeconds = entry.WorkSeconds,
                    StartSource = entry.StartSource,
                    StopSource = entry.StopSource,
                    Reason = entry.Reason,
                    TaskId = entry.TaskId != null ? await _database.GetTaskSyncUidByIdAsync(entry.TaskId.Value) : null,
                };

                var pushed = await tryAsync(async () =>
                {
                    if (isNew)
                    {
                        await _client.CreateAsync("time-entries", dto, token);
                    }
                    else
                    {
                        dto.Id = null;
                        await _client.UpdateAsync("time-entries", entry.SyncUid, dto, token);
                    }
                });

                if (isNew && !pushed)
                    continue;
                await _database.UpdateTimeEntryLinkAsync(entry);
                await _database.NotifySyncTableChangedAsync("time_entries");
            }

            // 5. Paused time sessions
            List<PausedTimeSession> pausedSessions;
            using (var db = _database.CreateDbContext())
            {
                // Every paused session is pushed. Its EntryId is turned into the uid of its time
                // entry, which step 4 saved for each entry it created successfully.
                pausedSessions = await db.PausedTimeSessions.OrderBy(p => p.Id).ToListAsync();
            }

            foreach (var session in pausedSessions)
            {
                bool isNew = string.IsNullOrEmpty(session.SyncUid);
                if (isNew)
                    session.SyncUid = Guid.NewGuid().ToString();

                var dto = new PausedTimeSessionSyncDto
                {
                    Id = session.SyncUid,
                    UserId = userId,
                    EntryId = session.EntryId != null ? await _database.GetTimeEntrySyncUidByIdAsync(session.EntryId.Value) : null,
                    StartDatetime = session.StartDatetime.HasValue ? ToMSformat(new DateTimeOffset(session.StartDatetime.Value)) : null,
                    EndDatetime = session.EndDatetime.HasValue ? ToMSformat(new DateTimeOffset(session.EndDatetime.Value)) : null,
                };

                var pushed = await tryAsync(async () =>
                {
                    if (isNew)
                    {
                        await _client.CreateAsync("paused-time-sessions", dto, token);
                    }
                    else
                    {
                        dto.Id = null;
                        await _client.UpdateAsync("paused-time-sessions", session.SyncUid, dto, token);
                    }
                });

                if (isNew && !pushed)
                    continue;
                await _database.UpdatePausedTimeSessionLinkAsync(session);
                await _database.NotifySyncTableChangedAsync("paused_time_sessions");
            }

            // 6. File attachments (user-scope only; skip file content itself, just names)
            List<FolderFile> files;
            using (var db = _database.CreateDbContext())
            {
                // All file rows are read here; the Deleted check is done inside the loop.
                files = await db.FolderFiles.ToListAsync();
            }

            foreach (var @file in files)
            {
                // A row that has a uid and is Deleted is skipped, while a Deleted row with no uid
                // still goes through as a create. Only metadata and the storage path are sent,
                // never the file contents.
                if (!string.IsNullOrEmpty(@file.SyncUid) && @file.Status == "Deleted")
                    continue;

                bool isNew = string.IsNullOrEmpty(@file.SyncUid);
                if (isNew)
                    @file.SyncUid = Guid.NewGuid().ToString();

                var dto = new FolderFileSyncDto
                {
                    Id = @file.SyncUid,
                    UserId = userId,
                    FileName = @file.FileName,
                    MimeType = @file.MimeType,
                    FileSize = @file.FileSize,
                    StoragePath = @file.StoragePath,
                    FolderId = @file.FolderId != null ? await _database.GetFolderSyncUidByIdAsync(@file.FolderId.Value) : null,
                    TaskId = @file.TaskId != null ? await _database.GetTaskSyncUidByIdAsync(@file.TaskId.Value) : null,
                };

                var pushed = await tryAsync(async () =>
                {
                    if (isNew)
                    {
                        await _client.CreateAsync("folder-files", dto, token);
                    }
                    else
                    {
                        dto.Id = null;
                        await _client.UpdateAsync("folder-files", @file.SyncUid, dto, token);
                    }
                });

                if (isNew && !pushed)
                    continue;
                await _database.UpdateFolderFileAsync(@file);
                await _database.NotifySyncTableChangedAsync("folder_files");
            }
        }

        /// <summary>
        /// Works in two phases. First it goes through the local queue of pending deletes; then it
        /// fetches one combined snapshot from sync/all and upserts each table in the same order the
        /// push uses. The calls here are not wrapped in tryAsync, so an exception ends the pull and
        /// reaches the caller of FullSyncAsync.
        /// </summary>
        private async Task pullAllAsync(int userId, string token)
        {
            // Apply queued soft-deletes
            var queued = await _database.GetQueuedSyncDeletesAsync();
            foreach (var q in queued)
            {
                // A queue entry counts as gone when fetching its uid from the matching endpoint
                // returns null. Table names use underscores while endpoints use hyphens, hence the
                // explicit mapping. An unknown table name gives false.
                bool gone = q.TargetTable switch
                {
                    "folders" => (await _client.GetAsync($"folders/{q.SyncUid}", token)) == null,
                    "tasks" => (await _client.GetAsync($"tasks/{q.SyncUid}", token)) == null,
                    "sticky_notes" => (await _client.GetAsync($"sticky-notes/{q.SyncUid}", token)) == null,
                    "time_entries" => (await _client.GetAsync($"time-entries/{q.SyncUid}", token)) == null,
                    "paused_time_sessions" => (await _client.GetAsync($"paused-time-sessions/{q.SyncUid}", token)) == null,
                    "folder_files" => (await _client.GetAsync($"folder-files/{q.SyncUid}", token)) == null,
                    _ => false
                };

                // For a row already gone, the local soft-delete is skipped, and the queue entry is
                // cleared.
                if (gone)
                {
                    await _database.ClearSyncDeleteAsync(q.Id);
                    continue;
                }

                // An unknown table name matches no case, so nothing is soft-deleted, but its queue
                // entry is still cleared below.
                switch (q.TargetTable)
                {
                    case "folders":
                        await _database.SoftDeleteFolderAsync(q.SyncUid);
                        break;
                    case "tasks":
                        await _database.SoftDeleteTaskAsync(q.SyncUid);
                        break;
                    case "sticky_notes":
                        await _database.SoftDeleteStickyNoteAsync(q.SyncUid);
                        break;
                    case "time_entries":
                        await _database.SoftDeleteTimeEntryAsync(q.SyncUid);
                        break;
                    case "paused_time_sessions":
                        await _database.SoftDeletePausedTimeSessionAsync(q.SyncUid);
                        break;
                    case "folder_files":
                        await _database.SoftDeleteFolderFileAsync(q.SyncUid);
                        break;
                }

                // Clearing the entry once it has been applied keeps the next pull from handling it
                // again.
                await _database.ClearSyncDeleteAsync(q.Id);
            }

            // A null snapshot ends the pull once the delete queue has been handled, and nothing is
            // upserted.
            var data = await _client.GetJwtUserAsync<dynamic>("sync", "all", token);
            if (data == null)
                return;

            // Folders first (parent-before-child, root-first)
            var dynFolders = ((IEnumerable<object>?)data.folders ?? []).ToList();
            // Roots are applied before children, so a child's parent uid can be turned into a
            // local id. Children keep the server's order, so a parent that is itself a child must
            // already be stored or come earlier in the list.
            var rootFolders = dynFolders.Where(x => (object?)((dynamic)x).parentFolderId == null).ToList();
            var childFolders = dynFolders.Where(x => (object?)((dynamic)x).parentFolderId != null).ToList();

            foreach (dynamic dynF in rootFolders)
                await applyFolderAsync(dynF, token);
            foreach (dynamic dynF in childFolders)
                await applyFolderAsync(dynF, token);
            // The silent notification is sent once per table after all its rows, whereas the push
            // notifies once per saved row.
            await _database.NotifySyncTableChangedSilentAsync("folders");

            // Tasks
            foreach (dynamic dynT in ((IEnumerable<object>?)data.tasks ?? []).ToList())
                await applyTaskAsync(dynT, token);
            await _database.NotifySyncTableChangedSilentAsync("tasks");

            // Sticky notes
            foreach (dynamic dynS in ((IEnumerable<object>?)data.stickyNotes ?? []).ToList())
                await applyStickyNoteAsync(dynS, token);
            await _database.NotifySyncTableChangedSilentAsync("sticky_notes");

            // Time entries
            foreach (dynamic dynTE in ((IEnumerable<object>?)data.timeEntries ?? []).ToList())
                await applyTimeEntryAsync(dynTE, token);
            await _database.NotifySyncTableChangedSilentAsync("time_entries");

            // Paused time sessions
            foreach (dynamic dynPTS in ((IEnumerable<object>?)data.pausedTimeSessions ?? []).ToList())
                await applyPausedTimeSessionAsync(dynPTS, token);
            await _database.NotifySyncTableChangedSilentAsync("paused_time_sessions");

            // Files (associations only today)
            foreach (dynamic dynFF in ((IEnumerable<object>?)data.folderFiles ?? []).ToList())
                await applyFolderFileAsync(dynFF, token);
            await _database.NotifySyncTableChangedSilentAsync("folder_files");
        }

        /// <summary>
        /// A Trashed folder is soft-deleted by uid and not upserted, and a Trashed entry with no id
        /// is ignored. Otherwise the parent uid is looked up as a local id and the folder is
        /// upserted by uid, with Name defaulting to empty and Status to Normal.
        /// </summary>
        private async Task applyFolderAsync(dynamic dynF, string? token)
        {
            if (dynF.status?.ToString() == "Trashed")
            {
                string? uid = dynF.id?.ToString();
                if (uid != null)
                    await _database.SoftDeleteFolderAsync(uid);
                return;
            }

            string? parentUid = dynF.parentFolderId?.ToString();
            int? resolvedParentId = null;
            if (parentUid != null)
                resolvedParentId = await _database.GetFolderIdBySyncUidAsync(parentUid);

            await _database.UpsertFolderAsync(new Folder
            {
                SyncUid = dynF.id.ToString(),
                Name = dynF.name?.ToString() ?? string.Empty,
                Description = dynF.description?.ToString(),
                Status = dynF.status?.ToString() ?? "Normal",
                ParentFolderId = resolvedParentId,
            });
        }

        /// <summary>
        /// Builds a full task row from the snapshot and upserts it by uid. There is no Trashed
        /// branch; the status number is stored as given. Numeric fields are read as text and
        /// converted, so a missing value takes its default (priority "1", others "0"), while
        /// non-numeric text makes Convert.ToInt32 throw. Dates go through DateTime.Parse, which
        /// uses the current culture, and pomodoroActiveFlag must cast to bool.
        /// </summary>
        private async Task applyTaskAsync(dynamic dynT, string? token)
        {
            var row = new TaskItem
            {
                SyncUid = dynT.id.ToString(),
                Title = dynT.title?.ToString() ?? string.Empty,
                FolderId = dynT.folderId != null ? await _database.GetFolderIdBySyncUidAsync(dynT.folderId.ToString()) : null,
                Description = dynT.description?.ToString(),
                Note = dynT.note?.ToString(),
                Status = Convert.ToInt32(dynT.status?.ToString() ?? "0"),
                Priority = Convert.ToInt32(dynT.priority?.ToString() ?? "1"),
                Type = Convert.ToInt32(dynT.type?.ToString() ?? "0"),
                Location = dynT.location?.ToString(),
                PausedTime = dynT.pausedTime?.ToString(),
                PausedReason = dynT.pausedReason?.ToString(),
                Link = dynT.link?.ToString(),
                AccumHours = Convert.ToInt32(dynT.accumHours?.ToString() ?? "0"),
                AccumMinutes = Convert.ToInt32(dynT.accumMinutes?.ToString() ?? "0"),
                AccumSeconds = Convert.ToInt32(dynT.accumSeconds?.ToString() ?? "0"),
                PomodoroAccumSeconds = Convert.ToInt32(dynT.pomodoroAccumSeconds?.ToString() ?? "0"),
                PomodoroActiveFlag = dynT.pomodoroActiveFlag != null && (bool)dynT.pomodoroActiveFlag ? 1 : 0,
                WorkType = Convert.ToInt32(dynT.workType?.ToString() ?? "0"),
                PassFail = dynT.passFail?.ToString(),
                OpenCount = Convert.ToInt32(dynT.openCount?.ToString() ?? "0"),
                ProofCount = Convert.ToInt32(dynT.proofCount?.ToString() ?? "0"),
                Deadline = dynT.deadline != null ? DateTime.Parse(dynT.deadline.ToString()) : null,
                Reminder = dynT.reminder != null ? DateTime.Parse(dynT.reminder.ToString()) : null,
                Hold = dynT.hold != null ? DateTime.Parse(dynT.hold.ToString()) : null,
                LastOpenDt = dynT.lastOpenDt != null ? DateTime.Parse(dynT.lastOpenDt.ToString()) : null,
                LastPauseUtc = dynT.lastPauseUtc != null ? DateTime.Parse(dynT.lastPauseUtc.ToString()) : null,
            };

            await _database.UpsertTaskAsync(row);
        }

        /// <summary>
        /// A Trashed note is soft-deleted by uid and not upserted. Otherwise its task uid is looked
        /// up as a local id, after the task step of this same pull has run, and an isPinned of true
        /// is stored as 1.
        /// </summary>
        private async Task applyStickyNoteAsync(dynamic dynS, string? token)
        {
            if (dynS.status?.ToString() == "Trashed")
            {
                string? uid = dynS.id?.ToString();
                if (uid != null)
                    await _database.SoftDeleteStickyNoteAsync(uid);
                return;
            }

            var row = new StickyNote
            {
                SyncUid = dynS.id.ToString(),
                Title = dynS.title?.ToString() ?? string.Empty,
                Description = dynS.description?.ToString(),
                Content = dynS.content?.ToString(),
                // The push sends a note's status as a number, 0 for "Normal", so 0 comes back as "Normal".
                Status = dynS.status == null || dynS.status.ToString() == "0" ? "Normal" : dynS.status.ToString(),
                TaskId = dynS.taskId != null ? await _database.GetTaskIdBySyncUidAsync(dynS.taskId.ToString()) : null,
                IsPinned = dynS.isPinned != null && (bool)dynS.isPinned ? 1 : 0,
            };

            await _database.UpsertStickyNoteAsync(row);
        }

        /// <summary>
        /// Upserts a time entry by uid. Its task uid is looked up as a local id after the task step
        /// of this pull has run.
        /// </summary>
        private async Task applyTimeEntryAsync(dynamic dynTE, string? token)
        {
            // Only the part before 'T' is kept, so a value in yyyy-MM-ddTHH:mm:ss form is cut to
            // its date before parsing, dropping any time or offset. A null date stays null.
            var date = ((string?)dynTE.date)?.Split('T')[0];
            var row = new TimeEntry
            {
                SyncUid = dynTE.id.ToString(),
                TaskId = dynTE.taskId != null ? await _database.GetTaskIdBySyncUidAsync(dynTE.taskId.ToString()) : null,
                Date = date != null ? DateTime.Parse(date) : null,
                PausedSeconds = Convert.ToInt32(dynTE.pausedSeconds?.ToString() ?? "0"),
                WorkSeconds = Convert.ToInt32(dynTE.workSeconds?.ToString() ?? "0"),
                StartSource = dynTE.startSource?.ToString(),
                StopSource = dynTE.stopSource?.ToString(),
                Reason = dynTE.reason?.ToString(),
                StartDatetime = dynTE.startDatetime != null ? DateTime.Parse(dynTE.startDatetime.ToString()) : null,
                EndDatetime = dynTE.endDatetime != null ? DateTime.Parse(dynTE.endDatetime.ToString()) : null,
            };

            await _database.UpsertTimeEntryAsync(row);
        }

        /// <summary>
        /// Upserts a paused session by uid. Its entry uid is looked up after the time-entry step of
        /// this pull has run, so entries from the same snapshot are already stored.
        /// </summary>
        private async Task applyPausedTimeSessionAsync(dynamic dynPTS, string? token)
        {
            var row = new PausedTimeSession
            {
                SyncUid = dynPTS.id.ToString(),
                EntryId = dynPTS.entryId != null ? await _database.GetTimeEntryIdBySyncUidAsync(dynPTS.entryId.ToString()) : null,
                StartDatetime = dynPTS.startDatetime != null ? DateTime.Parse(dynPTS.startDatetime.ToString()) : null,
                EndDatetime = dynPTS.endDatetime != null ? DateTime.Parse(dynPTS.endDatetime.ToString()) : null,
            };

            await _database.UpsertPausedTimeSessionAsync(row);
        }

        /// <summary>
        /// Upserts the file record only; no file content is fetched. The folder and task uids are
        /// looked up separately, and either one is skipped when the snapshot leaves it null. The
        /// server's status, including Deleted, is stored as given, and fileSize is converted from
        /// text with Convert.ToInt64.
        /// </summary>
        private async Task applyFolderFileAsync(dynamic dynFF, string? token)
        {
            var folderUid = dynFF.folderId?.ToString();
            var taskUid = dynFF.taskId?.ToString();

            var folderId = folderUid != null ? await _database.GetFolderIdBySyncUidAsync(folderUid) : null;
            var taskId = taskUid != null ? await _database.GetTaskIdBySyncUidAsync(taskUid) : null;

            var row = new FolderFile
            {
                SyncUid = dynFF.id.ToString(),
                FolderId = folderId,
                TaskId = taskId,
                FileName = dynFF.fileName?.ToString() ?? string.Empty,
                MimeType = dynFF.mimeType?.ToString(),
                FileSize = dynFF.fileSize != null ? Convert.ToInt64(dynFF.fileSize.ToString()) : null,
                StoragePath = dynFF.storagePath?.ToString(),
                Status = dynFF.status?.ToString() ?? "Normal",
            };

            await _database.UpsertFolderFileAsync(row);
        }

        // ---- Try helper: exception -> engine error event

        private async Task<bool> tryAsync(Func<Task> action)
        {
            // Exceptions are swallowed here and surfaced only through Error, and the result tells
            // whether the call got through. With no subscriber they are lost.
            try
            {
                await action();
                return true;
            }
            catch (Exception ex)
            {
                Error?.Invoke(ex);
                return false;
            }
        }

        // ---- Standard (MS-Format) UTC timestamp for the server, "Z"-suffixed.

        private static string ToMSformat(DateTimeOffset u) =>
            u.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'");
    }
}
