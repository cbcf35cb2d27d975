using System.Linq;
using System.Net.Http;
using System.Text.Json;
using System.Windows;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// Offline-first background synchronizer between the local database and the server API.
/// Every syncable entity carries a SyncUid. Local edits are pushed, deletions travel through
/// an outbox, and remote changes are pulled. Installs without an access token just idle.
/// </summary>
public partial class DataSyncEngine
{
    private static readonly TimeSpan Interval = TimeSpan.FromSeconds(20);
    private static readonly TimeSpan DebounceDelay = TimeSpan.FromSeconds(2);

    private readonly IServiceScopeFactory _scopeFactory;
    private readonly UserSession _session;
    private readonly DataSyncClient _client;
    private readonly SemaphoreSlim _gate = new(1, 1);
    private readonly System.Threading.Timer _timer;
    private CancellationTokenSource? _debounceCts;

    /// <summary>Raised once a pass has written remote changes to the local database.</summary>
    public event Action? SyncCompleted;
    private bool _remoteChangesApplied;

    public DataSyncEngine(IServiceScopeFactory scopeFactory, UserSession session, DataSyncClient client)
    {
        _scopeFactory = scopeFactory;
        _session = session;
        _client = client;
        _session.UserChanged += OnUserChanged;
        // The first tick fires only after one full Interval (20 s) and then every 20 s. The
        // callback discards the task, so a pass still running when the next tick fires makes that
        // tick wait on _gate and run straight afterwards, rather than being skipped.
        _timer = new System.Threading.Timer(_ => _ = SyncNowAsync(), null, Interval, Interval);
        // Starts a pass at once for a user who is already signed in, so the first sync does not
        // wait 20 s for the timer.
        if (_session.CurrentUser != null) _ = SyncNowAsync();
    }

    /// <summary>Coalesces bursts of local edits into ONE sync pass instead of one per keystroke.</summary>
    public void RequestSync()
    {
        // Each call cancels the delay still pending from the previous call, so only the last call
        // in a burst reaches SyncNowAsync. For example, edits at 0 s, 1 s and 1.5 s give one pass
        // at about 3.5 s.
        _debounceCts?.Cancel();
        var cts = new CancellationTokenSource();
        _debounceCts = cts;
        // The debounced pass still goes through _gate, so it can queue behind a timer pass that is
        // already running.
        _ = Task.Run(async () =>
        {
            // A cancelled delay surfaces as TaskCanceledException; returning here drops the
            // superseded request without syncing.
            try { await Task.Delay(DebounceDelay, cts.Token); }
            catch (TaskCanceledException) { return; }
            await SyncNowAsync();
        });
    }

    private void OnUserChanged()
    {
        // Signing out (CurrentUser null) starts nothing; only a sign-in or user switch triggers an
        // immediate pass.
        if (_session.CurrentUser != null) _ = SyncNowAsync();
    }

    public async Task SyncNowAsync()
    {
        // Timer ticks, debounced requests and user changes all funnel through this one-slot gate.
        // Callers are queued rather than dropped, so passes never overlap on the database or the
        // outbox.
        await _gate.WaitAsync();
        // Cleared INSIDE the gate, and the event raised AFTER releasing it, so handlers that
        // request another pass never run while the gate is still held.
        _remoteChangesApplied = false;
        // Any exception that escapes a per-type method, such as a failed SaveChangesAsync or a
        // lookup during the pull, ends the whole pass. The entity types after it wait for the next
        // pass, and only the exception type name is logged.
        try
        {
            var user = _session.CurrentUser;
            // Installs without a user or access token leave here. The finally block still releases
            // the gate and raises no event, because the flag is still false.
            if (user == null || string.IsNullOrEmpty(user.ServerAccessToken)) return;

            using var scope = _scopeFactory.CreateScope();
            var db = scope.ServiceProvider.GetRequiredService<AppDbContext>();
            // The null-forgiving operator holds because the check above already returned on a null
            // or empty token.
            var token = user.ServerAccessToken!;
            var userId = user.Id;

            // UIDs are given out and saved before any push. If the app stops after a create
            // reached the server, the retry reuses the same UID, and the create-or-update fallback
            // then updates the row instead of adding a second one.
            await PrepareMissingSyncIdentitiesAsync(db, userId);
            await db.SaveChangesAsync();

            // Push then pull, parent before child so foreign keys always resolve.
            await SyncProjectsAsync(db, userId, token);
            await SyncFoldersAsync(db, userId, token);
            await SyncTasksAsync(db, userId, token);
            await SyncStickyNotesAsync(db, userId, token);
            await SyncTimeEntriesAsync(db, userId, token);
            await SyncPausedTimeSessionsAsync(db, userId, token);
            await SyncFolderFilesAsync(db, userId, token);
        }
        catch (Exception ex) { SyncDiagnostics.Write("Sync pass failed: " + ex.GetType().Name); }
        finally
        {
            // The flag is copied and cleared before the gate is released, so a pass that starts
            // right after cannot see or reset this pass's result.
            var hadRemote = _remoteChangesApplied;
            _remoteChangesApplied = false;
            _gate.Release();
            if (hadRemote) SyncCompleted?.Invoke();
        }
    }

    private void MarkRemoteChangesIfPending(AppDbContext db)
    {
        // This must run before SaveChangesAsync, because saving resets every entry to Unchanged.
        // Pushes and outbox removals were already saved earlier in each method, so any pending
        // entries here come from the pull loop.
        if (db.ChangeTracker.Entries().Any(
                entry => entry.State is EntityState.Added or EntityState.Modified or EntityState.Deleted))
        {
            _remoteChangesApplied = true;
        }
    }

    /// <summary>Attempts the create first; if it fails the update runs instead.</summary>
    private static async Task CreateOrUpdateAsync(Func<Task> create, Func<Task> update)
    {
        // Any exception from the create, not only a conflict, triggers the update. If the update
        // also throws, the exception reaches the caller's catch and the row stays dirty.
        try { await create(); }
        catch { await update(); }
    }

    // ---------------------------------------------------------------- projects

    private async Task SyncProjectsAsync(AppDbContext db, int userId, string token)
    {
        // Push local edits.
        var dirty = await db.Projects
            .Where(p => p.UserId == userId && p.SyncDirty).ToListAsync();
        foreach (var p in dirty)
        {
            try
            {
                // The body carries the local SyncUid, so a create makes the server keep the same
                // identifier that every install uses.
                var dto = new ProjectSyncDto { Id = p.SyncUid, Name = p.Name, Description = p.Description, Color = p.Color, Deadline = p.Deadline };
                if (p.SyncEverSynced)
                {   // exists remotely -> authoritative update
                    // On updates the UID travels only in the route, so the body Id is cleared.
                    dto.Id = null;
                    await _client.UpdateAsync("projects", p.SyncUid, dto, token);
                }
                else
                {   // new -> create, falling back to an update
                    // The fallback clears the Id itself, because the same dto was built for the
                    // create and still carries it.
                    await CreateOrUpdateAsync(() => _client.CreateAsync("projects", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("projects", p.SyncUid, dto, token); });
                }
                // The flags change only after a push succeeds. A failure skips this line, so the
                // row is pushed again on the next pass.
                p.SyncDirty = false; p.SyncEverSynced = true;
            }
            catch { /* stays dirty; retried on the next pass */ }
        }
        // Saving here persists the cleared flags for the rows that pushed, even if the pull below
        // returns early.
        await db.SaveChangesAsync();

        // Push deletions.
        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "project").ToListAsync();
        foreach (var del in deletes)
        {
            // An outbox row is removed only after the server accepted the delete; a failed delete
            // stays queued for the next pass.
            try { await _client.DeleteAsync("projects", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { /* retried next pass */ }
        }
        await db.SaveChangesAsync();

        // Pull remote changes.
        List<ProjectSyncDto> remote;
        // If the list request fails, the pull for this type is skipped. The pass continues with
        // the next entity type, because the exception is not rethrown.
        try { remote = await _client.ListAsync<ProjectSyncDto>("projects", token); }
        catch { return; }

        // The set holds every row that was dirty at the start of this pass (pushed or not) and
        // every queued delete. Those UIDs are skipped on the pull, so a stale server copy cannot
        // overwrite a local edit or bring back a row deleted locally.
        var untouchable = UidSet(dirty.Select(p => p.SyncUid), deletes.Select(d => d.SyncUid));
        foreach (var dto in remote)
        {
            // Remote rows without an Id cannot be matched to a local row and are ignored.
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            // The lookup goes through the database and is scoped to the user, so rows of other
            // accounts on the same install are never matched or changed.
            var local = await db.Projects.FirstOrDefaultAsync(p => p.UserId == userId && p.SyncUid == dto.Id);
            if (local == null) { local = new Project { UserId = userId, SyncUid = dto.Id }; db.Projects.Add(local); }
            // A null remote Name or Color keeps the local value, while Description and Deadline
            // take the remote value even when it is null. A field cleared on the server therefore
            // clears locally only for the second group.
            local.Name = dto.Name ?? local.Name;
            local.Description = dto.Description;
            local.Color = dto.Color ?? local.Color;
            local.Deadline = dto.Deadline;
            // Pulled rows are marked clean and synced, so the next push updates them instead of
            // creating them again.
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        // Every UID the server listed, plus the untouchable set, is passed as the keep set. The
        // call currently removes nothing, as its own summary states.
        await ReconcileDeletedOnServerAsync(
            await db.Projects.Where(p => p.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

    // ----------------------------------------------------------------- folders

    private async Task SyncFoldersAsync(AppDbContext db, int userId, string token)
    {
        // Parent references travel as UIDs (any folder/task/project), so the arborescence
        // reproduces on every install.
        var dirty = await db.Folders.Where(f => f.UserId == userId && f.SyncDirty).ToListAsync();
        foreach (var f in dirty)
        {
            try
            {
                var dto = new FolderSyncDto
                {
                    Id = f.SyncUid, Label = f.Label, Color = f.Color,
                    ClEx2PinnedInMenu = f.ClEx2PinnedInMenu, FolderType = (int)f.FolderType,
                    CreatedAt = f.CreatedAt, ProjectUid = await ResolveUidAsync<Project>(db, userId, f.ProjectId),
                    ParentTaskUid = await ResolveUidAsync<TaskItem>(db, userId, f.ParentTaskId),
                    ParentFolderUid = await ResolveUidAsync<Folder>(db, userId, f.ParentFolderId)
                };
                if (f.SyncEverSynced)
                {   // exists remotely -> authoritative update
                    dto.Id = null;
                    await _client.UpdateAsync("folders", f.SyncUid, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(() => _client.CreateAsync("folders", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("folders", f.SyncUid, dto, token); });
                }
                f.SyncDirty = false; f.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "folder").ToListAsync();
        foreach (var del in deletes)
        {
            try { await _client.DeleteAsync("folders", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<FolderSyncDto> remote;
        try { remote = await _client.ListAsync<FolderSyncDto>("folders", token); }
        catch { return; }

        var untouchable = UidSet(dirty.Select(f => f.SyncUid), deletes.Select(d => d.SyncUid));
        // Resolve parent UIDs to local ids. Parents that have not been pulled yet resolve on
        // a later pass, when their own row exists.
        var projectByUid = await db.Projects.Where(p => p.UserId == userId && p.SyncUid != null)
            .Select(p => new { p.Id, p.SyncUid }).ToListAsync();
        var taskByUid = await db.Tasks.Where(t => t.UserId == userId && t.SyncUid != null)
            .Select(t => new { t.Id, t.SyncUid }).ToListAsync();
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null)
            .Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        // ToDictionary throws on a duplicate key. SyncUids must therefore be unique per user, or
        // the pull ends here and the rest of the pass is skipped.
        var projectIds = projectByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var taskIds = taskByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        foreach (var dto in remote)
        {
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            var local = await db.Folders.FirstOrDefaultAsync(f => f.UserId == userId && f.SyncUid == dto.Id);
            if (local == null) { local = new Folder { UserId = userId, SyncUid = dto.Id }; db.Folders.Add(local); }
            local.Label = dto.Label ?? local.Label;
            local.Color = dto.Color;
            local.ClEx2PinnedInMenu = dto.ClEx2PinnedInMenu;
            // The integer is cast to FolderType without a range check, so an unknown value from
            // the server is stored as it is. A null keeps the local type.
            local.FolderType = dto.FolderType != null ? (FolderType)dto.FolderType.Value : local.FolderType;
            local.CreatedAt = dto.CreatedAt ?? local.CreatedAt;
            local.ProjectId = dto.ProjectUid != null ? projectIds.GetValueOrDefault(dto.ProjectUid) : null;
            local.ParentTaskId = dto.ParentTaskUid != null ? taskIds.GetValueOrDefault(dto.ParentTaskUid) : null;
            local.ParentFolderId = dto.ParentFolderUid != null ? folderIds.GetValueOrDefault(dto.ParentFolderUid) : null;
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        await ReconcileDeletedOnServerAsync(
            await db.Folders.Where(f => f.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

    // ------------------------------------------------------------------- tasks

    private async Task SyncTasksAsync(AppDbContext db, int userId, string token)
    {
        var dirty = await db.Tasks.Where(t => t.UserId == userId && t.SyncDirty).ToListAsync();
        foreach (var t in dirty)
        {
            try
            {
                var dto = new TaskSyncDto
                {
                    Id = t.SyncUid, Title = t.Title, PriorityId = (int)t.PriorityId, IsCompleted = t.IsCompleted,
                    ProgressValue = t.ProgressValue, DueDate = t.DueDate, CreatedAt = t.CreatedAt,
                    Type = t.Type, TechnologyComponent = t.TechnologyComponent,
                    TaskNumber = t.TaskNumber, Description = t.Description,
                    GeneralDescription = t.GeneralDescription, LeftReferenceThick = t.LeftReferenceThick,
                    LeftReferenceThin = t.LeftReferenceThin, LeftReferenceDiff = t.LeftReferenceDiff,
                    RightReferenceThick = t.RightReferenceThick, RightReferenceThin = t.RightReferenceThin,
                    RightReferenceDiff = t.RightReferenceDiff, SetupOpsThickness = t.SetupOpsThickness,
                    CuttingThickness = t.CuttingThickness, IsOrthoposAttached = t.IsOrthoposAttached,
                    MarkingOnPanel = t.MarkingOnPanel, MarkingOnTemplate = t.MarkingOnTemplate,
                    PanelSideMarked = t.PanelSideMarked, TimeStarted = t.TimeStarted,
                    TotalMinutesSpent = t.TotalMinutesSpent, ClockifyId = t.ClockifyId,
                    JiraTicket = t.JiraTicket, UploadDirectory = t.UploadDirectory,
                    DeveloperName = t.DeveloperName, DeveloperCode = t.DeveloperCode,
                    HasCuttingThickness = t.HasCuttingThickness, HasThickThinDiff = t.HasThickThinDiff,
                    TotalResolutionMinutes = t.TotalResolutionMinutes, CompletionDate = t.CompletionDate,
                    RichContentXaml = t.RichContentXaml,
                    ProjectUid = await ResolveUidAsync<Project>(db, userId, t.ProjectId),
                    FolderUid = await ResolveUidAsync<Folder>(db, userId, t.FolderId),
                    SubTasks = t.SubTasks.Select(s => new SubTaskSyncDto { Id = s.Id, Title = s.Title, IsCompleted = s.IsCompleted }).ToList()
                };
                if (t.SyncEverSynced)
                {   // exists remotely -> authoritative update (the normal path)
                    dto.Id = null;
                    await _client.UpdateAsync("tasks", t.SyncUid, dto, token);
                }
                else
                {   // new -> create, updating instead if that fails
                    await CreateOrUpdateAsync(() => _client.CreateAsync("tasks", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("tasks", t.SyncUid, dto, token); });
                }
                t.SyncDirty = false; t.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "task").ToListAsync();
        foreach (var del in deletes)
        {
            try { await _client.DeleteAsync("tasks", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<TaskSyncDto> remote;
        try { remote = await _client.ListAsync<TaskSyncDto>("tasks", token); }
        catch { return; }

        var untouchable = UidSet(dirty.Select(t => t.SyncUid), deletes.Select(d => d.SyncUid));
        var projectByUid = await db.Projects.Where(p => p.UserId == userId && p.SyncUid != null)
            .Select(p => new { p.Id, p.SyncUid }).ToListAsync();
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null)
            .Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        var projectIds = projectByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        foreach (var dto in remote)
        {
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            var local = await db.Tasks.FirstOrDefaultAsync(t => t.UserId == userId && t.SyncUid == dto.Id);
            if (local == null) { local = new TaskItem { UserId = userId, SyncUid = dto.Id }; db.Tasks.Add(local); }
            local.Title = dto.Title ?? local.Title;
            // PriorityId is cast to PriorityLevel without a range check, unlike the nullable
            // fields that fall back to the local value.
            local.PriorityId = (PriorityLevel)dto.PriorityId;
            local.IsCompleted = dto.IsCompleted;
            local.ProgressValue = dto.ProgressValue;
            local.DueDate = dto.DueDate;
            local.CreatedAt = dto.CreatedAt ?? local.CreatedAt;
            local.Type = dto.Type; local.TechnologyComponent = dto.TechnologyComponent;
            local.TaskNumber = dto.TaskNumber; local.Description = dto.Description;
            local.GeneralDescription = dto.GeneralDescription;
            local.LeftReferenceThick = dto.LeftReferenceThick; local.LeftReferenceThin = dto.LeftReferenceThin;
            local.LeftReferenceDiff = dto.LeftReferenceDiff; local.RightReferenceThick = dto.RightReferenceThick;
            local.RightReferenceThin = dto.RightReferenceThin; local.RightReferenceDiff = dto.RightReferenceDiff;
            local.SetupOpsThickness = dto.SetupOpsThickness; local.CuttingThickness = dto.CuttingThickness;
            local.IsOrthoposAttached = dto.IsOrthoposAttached; local.MarkingOnPanel = dto.MarkingOnPanel;
            local.MarkingOnTemplate = dto.MarkingOnTemplate; local.PanelSideMarked = dto.PanelSideMarked;
            local.TimeStarted = dto.TimeStarted; local.TotalMinutesSpent = dto.TotalMinutesSpent;
            local.ClockifyId = dto.ClockifyId; local.JiraTicket = dto.JiraTicket;
            local.UploadDirectory = dto.UploadDirectory; local.DeveloperName = dto.DeveloperName;
            local.DeveloperCode = dto.DeveloperCode; local.HasCuttingThickness = dto.HasCuttingThickness;
            local.HasThickThinDiff = dto.HasThickThinDiff; local.TotalResolutionMinutes = dto.TotalResolutionMinutes;
            local.CompletionDate = dto.CompletionDate; local.RichContentXaml = dto.RichContentXaml;
            local.ProjectId = dto.ProjectUid != null ? projectIds.GetValueOrDefault(dto.ProjectUid) : null;
            local.FolderId = dto.FolderUid != null ? folderIds.GetValueOrDefault(dto.FolderUid) : null;
            // Sub-tasks are mirrored from the server on every pulled task: local sub-tasks whose
            // ids the server did not send are deleted.
            ApplySubTasks(db, local, dto.SubTasks);
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        await ReconcileDeletedOnServerAsync(
            await db.Tasks.Where(t => t.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

    /// <summary>Mirrors a remote task's sub-tasks (same id = same node); newly pulled ids keep their
    /// server id so a later push updates rather than duplicates.</summary>
    private static void ApplySubTasks(AppDbContext db, TaskItem local, List<SubTaskSyncDto>? remoteSubs)
    {
        // A null sub-task list counts as empty, so a remote task sent without sub-tasks removes
        // all local sub-tasks of that task.
        remoteSubs ??= new List<SubTaskSyncDto>();
        var remoteIds = remoteSubs.Select(s => s.Id).ToHashSet();
        // ToList copies the matches first, because removing from local.SubTasks while enumerating
        // that same collection would throw.
        foreach (var gone in local.SubTasks.Where(s => !remoteIds.Contains(s.Id)).ToList())
        {
            // The sub-task is removed both from the navigation collection and from the DbSet, so
            // the row is deleted and not merely detached from its parent.
            local.SubTasks.Remove(gone);
            db.SubTasks.Remove(gone);
        }
        foreach (var remoteSub in remoteSubs)
        {
            // If the same id appears twice in the remote list, the first occurrence creates the
            // sub-task and the second only updates it, because the new item is already in
            // local.SubTasks.
            var existing = local.SubTasks.FirstOrDefault(s => s.Id == remoteSub.Id);
            if (existing == null)
            {
                // TaskItemId is copied from local.Id, which is still zero for a task created in
                // this same loop.
                var created = new SubTask { Id = remoteSub.Id, Title = remoteSub.Title, IsCompleted = remoteSub.IsCompleted, TaskItemId = local.Id };
                local.SubTasks.Add(created);
                db.SubTasks.Add(created);
            }
            else { existing.Title = remoteSub.Title; existing.IsCompleted = remoteSub.IsCompleted; }
        }
    }

    // ------------------------------------------------------------ sticky notes

    private async Task SyncStickyNotesAsync(AppDbContext db, int userId, string token)
    {
        var dirty = await db.StickyNotes.Where(n => n.UserId == userId && n.SyncDirty).ToListAsync();
        foreach (var n in dirty)
        {
            try
            {
                var dto = new StickyNoteSyncDto
                {
                    Id = n.SyncUid, Title = n.Title, Content = n.Content, Color = n.Color,
                    Category = n.Category, UpdatedAt = n.UpdatedAt, PlacementLeft = n.PlacementLeft,
                    PlacementTop = n.PlacementTop, PlacementWidth = n.PlacementWidth,
                    PlacementHeight = n.PlacementHeight,
                    FolderUid = await ResolveUidAsync<Folder>(db, userId, n.FolderId),
                    TaskUid = await ResolveUidAsync<TaskItem>(db, userId, n.TaskId),
                    ProjectUid = await ResolveUidAsync<Project>(db, userId, n.ProjectId)
                };
                if (n.SyncEverSynced)
                {
                    dto.Id = null; await _client.UpdateAsync("sticky-notes", n.SyncUid, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(() => _client.CreateAsync("sticky-notes", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("sticky-notes", n.SyncUid, dto, token); });
                }
                n.SyncDirty = false; n.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "stickyNote").ToListAsync();
        foreach (var del in deletes)
        {
            try { await _client.DeleteAsync("sticky-notes", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<StickyNoteSyncDto> remote;
        try { remote = await _client.ListAsync<StickyNoteSyncDto>("sticky-notes", token); }
        catch { return; }

        var untouchable = UidSet(dirty.Select(n => n.SyncUid), deletes.Select(d => d.SyncUid));
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null)
            .Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        var taskByUid = await db.Tasks.Where(t => t.UserId == userId && t.SyncUid != null)
            .Select(t => new { t.Id, t.SyncUid }).ToListAsync();
        var projectByUid = await db.Projects.Where(p => p.UserId == userId && p.SyncUid != null)
            .Select(p => new { p.Id, p.SyncUid }).ToListAsync();
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var taskIds = taskByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var projectIds = projectByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        foreach (var dto in remote)
        {
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            var local = await db.StickyNotes.FirstOrDefaultAsync(n => n.UserId == userId && n.SyncUid == dto.Id);
            if (local == null) { local = new StickyNote { UserId = userId, SyncUid = dto.Id }; db.StickyNotes.Add(local); }
            local.Title = dto.Title ?? local.Title; local.Content = dto.Content ?? local.Content;
            local.Color = dto.Color ?? local.Color; local.Category = dto.Category;
            local.UpdatedAt = dto.UpdatedAt ?? local.UpdatedAt;
            local.PlacementLeft = dto.PlacementLeft; local.PlacementTop = dto.PlacementTop;
            local.PlacementWidth = dto.PlacementWidth; local.PlacementHeight = dto.PlacementHeight;
            local.FolderId = dto.FolderUid != null ? folderIds.GetValueOrDefault(dto.FolderUid) : null;
            local.TaskId = dto.TaskUid != null ? taskIds.GetValueOrDefault(dto.TaskUid) : null;
            local.ProjectId = dto.ProjectUid != null ? projectIds.GetValueOrDefault(dto.ProjectUid) : null;
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        await ReconcileDeletedOnServerAsync(
            await db.StickyNotes.Where(n => n.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

    // ------------------------------------------------------------- time entries

    private async Task SyncTimeEntriesAsync(AppDbContext db, int userId, string token)
    {
        var dirty = await db.TimeEntries.Where(e => e.UserId == userId && e.SyncDirty).ToListAsync();
        foreach (var e in dirty)
        {
            try
            {
                var dto = new TimeEntrySyncDto
                {
                    Id = e.SyncUid, ClockifyId = e.ClockifyId, UpdatedAt = e.UpdatedAt, MinutesSpent = e.MinutesSpent,
                    EntryType = e.EntryType, TaskTitle = e.TaskTitle, TechnologyComponent = e.TechnologyComponent,
                    StartTime = e.StartTime, EndTime = e.EndTime,
                    TaskUid = await ResolveUidAsync<TaskItem>(db, userId, e.TaskId),
                    ProjectUid = await ResolveUidAsync<Project>(db, userId, e.ProjectId),
                    FolderUid = await ResolveUidAsync<Folder>(db, userId, e.FolderId)
                };
                if (e.SyncEverSynced)
                {
                    dto.Id = null; await _client.UpdateAsync("time-entries", e.SyncUid, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(() => _client.CreateAsync("time-entries", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("time-entries", e.SyncUid, dto, token); });
                }
                e.SyncDirty = false; e.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "timeEntry").ToListAsync();
        foreach (var del in deletes)
        {
            try { await _client.DeleteAsync("time-entries", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<TimeEntrySyncDto> remote;
        try { remote = await _client.ListAsync<TimeEntrySyncDto>("time-entries", token); }
        catch { return; }

        var untouchable = UidSet(dirty.Select(e => e.SyncUid), deletes.Select(d => d.SyncUid));
        var taskByUid = await db.Tasks.Where(t => t.UserId == userId && t.SyncUid != null)
            .Select(t => new { t.Id, t.SyncUid }).ToListAsync();
        var projectByUid = await db.Projects.Where(p => p.UserId == userId && p.SyncUid != null)
            .Select(p => new { p.Id, p.SyncUid }).ToListAsync();
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null)
            .Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        var taskIds = taskByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var projectIds = projectByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        foreach (var dto in remote)
        {
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            var local = await db.TimeEntries.FirstOrDefaultAsync(e => e.UserId == userId && e.SyncUid == dto.Id);
            if (local == null) { local = new TimeEntry { UserId = userId, SyncUid = dto.Id }; db.TimeEntries.Add(local); }
            local.ClockifyId = dto.ClockifyId; local.UpdatedAt = dto.UpdatedAt ?? local.UpdatedAt;
            local.MinutesSpent = dto.MinutesSpent; local.EntryType = dto.EntryType;
            local.TaskTitle = dto.TaskTitle; local.TechnologyComponent = dto.TechnologyComponent;
            local.StartTime = dto.StartTime ?? local.StartTime; local.EndTime = dto.EndTime ?? local.EndTime;
            local.TaskId = dto.TaskUid != null ? taskIds.GetValueOrDefault(dto.TaskUid) : null;
            local.ProjectId = dto.ProjectUid != null ? projectIds.GetValueOrDefault(dto.ProjectUid) : null;
            local.FolderId = dto.FolderUid != null ? folderIds.GetValueOrDefault(dto.FolderUid) : null;
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        await ReconcileDeletedOnServerAsync(
            await db.TimeEntries.Where(e => e.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

    // -------------------------------------------------- paused time sessions

    /// <summary>Pushes and pulls the paused timer sessions like the other tables.</summary>
    private async Task SyncPausedTimeSessionsAsync(AppDbContext db, int userId, string token)
    {
        var dirty = await db.PausedTimeSessions.Where(s => s.UserId == userId && s.SyncDirty).ToListAsync();
        foreach (var s in dirty)
        {
            try
            {
                var dto = new PausedTimeSessionSyncDto
                {
                    Id = s.SyncUid, IsTimerActive = s.IsTimerActive, ActiveTimerStartUtc = s.ActiveTimerStartUtc,
                    ElapsedSeconds = s.ElapsedSeconds, IsFocusMode = s.IsFocusMode, UpdatedAt = s.UpdatedAt, Title = s.Title,
                    TaskUid = await ResolveUidAsync<TaskItem>(db, userId, s.TaskId),
                    ProjectUid = await ResolveUidAsync<Project>(db, userId, s.ProjectId),
                    FolderUid = await ResolveUidAsync<Folder>(db, userId, s.FolderId)
                };
                if (s.SyncEverSynced)
                {
                    dto.Id = null; await _client.UpdateAsync("paused-time-sessions", s.SyncUid, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(() => _client.CreateAsync("paused-time-sessions", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("paused-time-sessions", s.SyncUid, dto, token); });
                }
                s.SyncDirty = false; s.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "pausedTimeSession").ToListAsync();
        foreach (var del in deletes)
        {
            try { await _client.DeleteAsync("paused-time-sessions", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<PausedTimeSessionSyncDto> remote2;
        try { remote2 = await _client.ListAsync<PausedTimeSessionSyncDto>("paused-time-sessions", token); }
        catch { return; }

        var untouchable = UidSet(dirty.Select(s => s.SyncUid), deletes.Select(d => d.SyncUid));
        var taskByUid = await db.Tasks.Where(t => t.UserId == userId && t.SyncUid != null).Select(t => new { t.Id, t.SyncUid }).ToListAsync();
        var projectByUid = await db.Projects.Where(p => p.UserId == userId && p.SyncUid != null).Select(p => new { p.Id, p.SyncUid }).ToListAsync();
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null).Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        var taskIds = taskByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var projectIds = projectByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        foreach (var dto in remote2)
        {
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            var local = await db.PausedTimeSessions.FirstOrDefaultAsync(s => s.UserId == userId && s.SyncUid == dto.Id);
            if (local == null) { local = new PausedTimeSession { UserId = userId, SyncUid = dto.Id }; db.PausedTimeSessions.Add(local); }
            local.IsTimerActive = dto.IsTimerActive;
            local.ActiveTimerStartUtc = dto.ActiveTimerStartUtc;
            local.ElapsedSeconds = dto.ElapsedSeconds; local.IsFocusMode = dto.IsFocusMode;
            local.UpdatedAt = dto.UpdatedAt ?? local.UpdatedAt; local.Title = dto.Title;
            local.TaskId = dto.TaskUid != null ? taskIds.GetValueOrDefault(dto.TaskUid) : null;
            local.ProjectId = dto.ProjectUid != null ? projectIds.GetValueOrDefault(dto.ProjectUid) : null;
            local.FolderId = dto.FolderUid != null ? folderIds.GetValueOrDefault(dto.FolderUid) : null;
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        await ReconcileDeletedOnServerAsync(
            await db.PausedTimeSessions.Where(s => s.UserId == userId).ToListAsync(), db,
            UidSet(remote2.Select(r => r.Id), untouchable));
    }

    // ------------------------------------------------------------ folder files

    /// <summary>Syncs the folder file records; the files' contents are not synced.</summary>
    private async Task SyncFolderFilesAsync(AppDbContext db, int userId, string token)
    {
        var dirty = await db.FolderFiles.Where(f => f.UserId == userId && f.SyncDirty).ToListAsync();
        foreach (var f in dirty)
        {
            try
            {
                var dto = new FolderFileSyncDto
                {
                    Id = f.SyncUid, Label = f.Label, FilePath = f.FilePath,
                    OriginalPath = f.OriginalPath, UploadedAt = f.UploadedAt,
                    FolderUid = await ResolveUidAsync<Folder>(db, userId, f.FolderId)
                };
                if (f.SyncEverSynced)
                {
                    dto.Id = null; await _client.UpdateAsync("folder-files", f.SyncUid, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(() => _client.CreateAsync("folder-files", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("folder-files", f.SyncUid, dto, token); });
                }
                f.SyncDirty = false; f.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "folderFile").ToListAsync();
        foreach (var del in deletes)
        {
            try { await _client.DeleteAsync("folder-files", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<FolderFileSyncDto> remote;
        try { remote = await _client.ListAsync<FolderFileSyncDto>("folder-files", token); }
        catch { return; }

        var untouchable = UidSet(dirty.Select(f => f.SyncUid), deletes.Select(d => d.SyncUid));
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null).Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        foreach (var dto in remote)
        {
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            var local = await db.FolderFiles.FirstOrDefaultAsync(f => f.UserId == userId && f.SyncUid == dto.Id);
            if (local == null) { local = new FolderFile { UserId = userId, SyncUid = dto.Id }; db.FolderFiles.Add(local); }
            local.Label = dto.Label ?? local.Label; local.FilePath = dto.FilePath ?? local.FilePath;
            local.OriginalPath = dto.OriginalPath ?? local.OriginalPath;
            local.UploadedAt = dto.UploadedAt ?? local.UploadedAt;
            local.FolderId = dto.FolderUid != null ? folderIds.GetValueOrDefault(dto.FolderUid) : null;
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        await ReconcileDeletedOnServerAsync(
            await db.FolderFiles.Where(f => f.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

    // ------------------------------------------------------------------ utils

    private static async Task<int?> ResolveLocalIdAsync(Microsoft.EntityFrameworkCore.DbSet<Folder> folders,
        int userId, string parentUid, Dictionary<string, int> uidToId)
    {
        if (uidToId.TryGetValue(parentUid, out var id)) return id;
        return await folders.Where(f => f.UserId == userId && f.SyncUid == parentUid)
            .Select(f => (int?)f.Id).FirstOrDefaultAsync();
    }
    /// <summary>True when the stored rich content parses and has renderable content.</summary>
    private static bool HasRenderableRichContent(string? xaml)
    {
        var document = TaskContentPdfRenderer.ParseRichContent(xaml);
        return document != null && TaskContentPdfRenderer.HasRenderableContent(document);
    }
    /// <summary>Gives every not-yet-synced row a SyncUid and marks it dirty so the next push picks it up.</summary>
    private static async Task PrepareMissingSyncIdentitiesAsync(AppDbContext db, int userId)
    {
        // Every row never synced is marked dirty again on each pass, so it keeps being pushed
        // until one push succeeds and sets SyncEverSynced.
        foreach (var t in await db.Tasks.Where(x => x.UserId == userId && !x.SyncEverSynced).ToListAsync()) EnsureUid(t);
        foreach (var p in await db.Projects.Where(x => x.UserId == userId && !x.SyncEverSynced).ToListAsync()) EnsureUid(p);
        foreach (var f in await db.Folders.Where(x => x.UserId == userId && !x.SyncEverSynced).ToListAsync()) EnsureUid(f);
        foreach (var n in await db.StickyNotes.Where(x => x.UserId == userId && !x.SyncEverSynced).ToListAsync()) EnsureUid(n);
        foreach (var e in await db.TimeEntries.Where(x => x.UserId == userId && !x.SyncEverSynced).ToListAsync()) EnsureUid(e);
        foreach (var s in await db.PausedTimeSessions.Where(x => x.UserId == userId && !x.SyncEverSynced).ToListAsync()) EnsureUid(s);
        foreach (var fl in await db.FolderFiles.Where(x => x.UserId == userId && !x.SyncEverSynced).ToListAsync()) EnsureUid(fl);
    }

    internal static void EnsureUid(ISyncable entity)
    {
        // An existing UID is never replaced, because the server identifies the row by it. Only
        // null, empty or whitespace gets a new GUID.
        if (string.IsNullOrWhiteSpace(entity.SyncUid)) entity.SyncUid = Guid.NewGuid().ToString();
        // The row is always marked dirty, even when it already had a UID.
        entity.SyncDirty = true;
    }

    /// <summary>
    /// Deliberately deletes nothing: a row missing from the server's list is never removed
    /// locally, so an offline or failed list cannot wipe synced data.
    /// </summary>
    private static Task ReconcileDeletedOnServerAsync<T>(List<T> candidates, AppDbContext db,
        HashSet<string> keepUids) where T : class, ISyncable => Task.CompletedTask;

    private static HashSet<string> UidSet(params IEnumerable<string>[] sources)
    {
        // Null UIDs are skipped, which lets callers pass raw remote Ids and local SyncUids without
        // filtering. Duplicates collapse into one entry.
        var set = new HashSet<string>();
        foreach (var source in sources)
            foreach (var uid in source)
                if (uid != null) set.Add(uid);
        return set;
    }
}
