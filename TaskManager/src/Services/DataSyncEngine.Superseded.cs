// Superseded: the six per-entity sync methods of an earlier DataSyncEngine, moved here unchanged
// out of DataSyncEngine.cs. They use fields of another product's models and no project compiles
// this file; SyncNowAsync calls the pieces .3, .4, .5, .6, .7 and .Notes instead.
using System.Linq;
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public partial class DataSyncEngine
{
    // ----------------------------------------------------------------- folders

    private async Task SyncFoldersAsync(AppDbContext db, int userId, string token)
    {
        // Parent references travel as UIDs (any folder/task/project), so the arborescence
        // reproduces on every install.
        var dirty = await db.Folders.Where(f => f.UserId == userId && f.SyncDirty).ToListAsync();
        // Each dirty folder is pushed on its own, so a failure on one row does not stop the rest
        // of the loop.
        foreach (var f in dirty)
        {
            // A push that throws is swallowed before the flags at the end of this block are
            // cleared, so that folder stays dirty and is sent again on the next pass.
            try
            {
                // The three parent ids are turned into uids by three separate awaited
                // ResolveUidAsync calls before any request is made.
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
                    // The update call takes the SyncUid as its own argument, so the body is sent
                    // with Id cleared.
                    dto.Id = null;
                    await _client.UpdateAsync("folders", f.SyncUid, dto, token);
                }
                else
                {
                    // The create call sends the body with Id still set to the local SyncUid; only
                    // the fallback update clears it, the same way the direct update path does.
                    await CreateOrUpdateAsync(() => _client.CreateAsync("folders", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("folders", f.SyncUid, dto, token); });
                }
                // These flags are set only after the push returned; a pushed row is then marked
                // ever-synced, so later edits take the update branch.
                f.SyncDirty = false; f.SyncEverSynced = true;
            }
            catch { }
        }
        // Saving here keeps the cleared flags even if the listing below fails and the method
        // returns early.
        await db.SaveChangesAsync();

        // Outbox rows are matched on the literal entity type "folder"; each method here reads its
        // own type string.
        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "folder").ToListAsync();
        foreach (var del in deletes)
        {
            // The outbox row is removed only after the delete call returned, so a failed delete
            // stays queued for the next pass.
            try { await _client.DeleteAsync("folders", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<FolderSyncDto> remote;
        // Without a server list there is nothing to merge or reconcile; the pushes and deletes are
        // already saved.
        try { remote = await _client.ListAsync<FolderSyncDto>("folders", token); }
        catch { return; }

        // The set holds the uid of every row that was dirty at the start of this pass, whether or
        // not its push succeeded, plus every queued delete. Server rows with these uids are
        // skipped below.
        var untouchable = UidSet(dirty.Select(f => f.SyncUid), deletes.Select(d => d.SyncUid));
        // Resolve parent UIDs to local ids. Parents that have not been pulled yet resolve on
        // a later pass, when their own row exists.
        var projectByUid = await db.Projects.Where(p => p.UserId == userId && p.SyncUid != null)
            .Select(p => new { p.Id, p.SyncUid }).ToListAsync();
        // Task ids are needed here only to rebuild ParentTaskId on pulled folders.
        var taskByUid = await db.Tasks.Where(t => t.UserId == userId && t.SyncUid != null)
            .Select(t => new { t.Id, t.SyncUid }).ToListAsync();
        // This list is read before the loop below, so a folder that the loop itself adds is not in
        // it during this pass.
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null)
            .Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        // ToDictionary throws on a duplicate key. SyncUids must therefore be unique per user, or
        // the pull ends here and the rest of the pass is skipped.
        var projectIds = projectByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var taskIds = taskByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        // Server rows are applied in list order, and each one does its own database lookup for the
        // matching local folder.
        foreach (var dto in remote)
        {
            // A server row without an Id cannot be matched to a local row and is ignored.
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            // Rows are matched on user and SyncUid together, so the same uid under another user is
            // never touched.
            var local = await db.Folders.FirstOrDefaultAsync(f => f.UserId == userId && f.SyncUid == dto.Id);
            // A server folder with no local match becomes a new local row that carries the server
            // uid.
            if (local == null) { local = new Folder { UserId = userId, SyncUid = dto.Id }; db.Folders.Add(local); }
            // A null label keeps the local one, while Color is copied as sent. For example, local
            // label "Work" and color "#f00" against a server row with both null leaves "Work" and
            // a null color.
            local.Label = dto.Label ?? local.Label;
            local.Color = dto.Color;
            local.ClEx2PinnedInMenu = dto.ClEx2PinnedInMenu;
            // The integer is cast to FolderType without a range check, so an unknown value from
            // the server is stored as it is. A null keeps the local type.
            local.FolderType = dto.FolderType != null ? (FolderType)dto.FolderType.Value : local.FolderType;
            // A null creation time keeps the local value.
            local.CreatedAt = dto.CreatedAt ?? local.CreatedAt;
            // A null server uid clears the local link to null. There is no timestamp check in this
            // loop: any server row outside the skip set overwrites the local fields.
            local.ProjectId = dto.ProjectUid != null ? projectIds.GetValueOrDefault(dto.ProjectUid) : null;
            local.ParentTaskId = dto.ParentTaskUid != null ? taskIds.GetValueOrDefault(dto.ParentTaskUid) : null;
            local.ParentFolderId = dto.ParentFolderUid != null ? folderIds.GetValueOrDefault(dto.ParentFolderUid) : null;
            // Pulled rows are marked clean and ever-synced, so the merge itself is not pushed
            // back, and later local edits go out as updates.
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        // Called after every server row is applied and before the save, so it sees all the changes
        // this loop made.
        MarkRemoteChangesIfPending(db);
        // The merge is saved before reconciling, so the local rows loaded for the next call
        // include the folders added above.
        await db.SaveChangesAsync();
        // The uid set passed on joins the server list with the skip set, so a row pushed or
        // deleted this pass counts as present even if the listing lacks it.
        await ReconcileDeletedOnServerAsync(
            await db.Folders.Where(f => f.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

    // ------------------------------------------------------------------- tasks

    private async Task SyncTasksAsync(AppDbContext db, int userId, string token)
    {
        // Unlike the folder pass, the dirty tasks are loaded without an explicit Include of
        // SubTasks, and the DTO below reads t.SubTasks from these rows.
        var dirty = await db.Tasks.Where(t => t.UserId == userId && t.SyncDirty).ToListAsync();
        foreach (var t in dirty)
        {
            try
            {
                // PriorityId is sent as its integer value, and sub-tasks travel inside the task
                // body with their local ids rather than as separate rows.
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
                // A task that reached the server once always takes this update branch, even if the
                // server copy has since gone.
                if (t.SyncEverSynced)
                {   // exists remotely -> authoritative update (the normal path)
                    dto.Id = null;
                    await _client.UpdateAsync("tasks", t.SyncUid, dto, token);
                }
                else
                {   // new -> create, updating instead if that fails
                    // The create and fallback lambdas share one DTO, so the fallback clearing Id
                    // changes the same object that create sent.
                    await CreateOrUpdateAsync(() => _client.CreateAsync("tasks", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("tasks", t.SyncUid, dto, token); });
                }
                // Reached only when the push did not throw, so a failed task keeps SyncDirty and
                // stays in the skip set built below.
                t.SyncDirty = false; t.SyncEverSynced = true;
            }
            catch { }
        }
        // Persists the cleared flags before the deletes, so a later failure cannot undo them.
        await db.SaveChangesAsync();

        // Only outbox rows typed "task" are sent to the tasks endpoint.
        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "task").ToListAsync();
        foreach (var del in deletes)
        {
            // A failed delete leaves its outbox row queued, and that uid stays in the skip set for
            // this pass.
            try { await _client.DeleteAsync("tasks", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<TaskSyncDto> remote;
        // Returning here also skips the reconcile step, so nothing local is removed when the
        // server cannot be read.
        try { remote = await _client.ListAsync<TaskSyncDto>("tasks", token); }
        catch { return; }

        // Built from the dirty list read at the start, so a task whose push failed is still
        // protected from the server copy.
        var untouchable = UidSet(dirty.Select(t => t.SyncUid), deletes.Select(d => d.SyncUid));
        // Tasks link to projects and folders only, so no task map is built here.
        var projectByUid = await db.Projects.Where(p => p.UserId == userId && p.SyncUid != null)
            .Select(p => new { p.Id, p.SyncUid }).ToListAsync();
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null)
            .Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        var projectIds = projectByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        foreach (var dto in remote)
        {
            // Null ids and uids in the skip set are skipped before any lookup.
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            // The lookup reads the database rather than this loop's added rows, so each server uid
            // is expected to appear once in the list.
            var local = await db.Tasks.FirstOrDefaultAsync(t => t.UserId == userId && t.SyncUid == dto.Id);
            // A task that is new on this install gets the server uid as its SyncUid.
            if (local == null) { local = new TaskItem { UserId = userId, SyncUid = dto.Id }; db.Tasks.Add(local); }
            // Only the title and CreatedAt fall back to the local value on null; the other scalar
            // fields are copied as sent.
            local.Title = dto.Title ?? local.Title;
            // PriorityId is cast to PriorityLevel without a range check, unlike the nullable
            // fields that fall back to the local value.
            local.PriorityId = (PriorityLevel)dto.PriorityId;
            // Copied as sent, so the server value always replaces the local one.
            local.IsCompleted = dto.IsCompleted;
            local.ProgressValue = dto.ProgressValue;
            // A null due date from the server clears the local due date.
            local.DueDate = dto.DueDate;
            // A null creation time keeps the local value.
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
            // A null or unknown project uid is handled by the same ternary as in the folder pass.
            local.ProjectId = dto.ProjectUid != null ? projectIds.GetValueOrDefault(dto.ProjectUid) : null;
            local.FolderId = dto.FolderUid != null ? folderIds.GetValueOrDefault(dto.FolderUid) : null;
            // Sub-tasks are mirrored from the server on every pulled task: local sub-tasks whose
            // ids the server did not send are deleted.
            ApplySubTasks(db, local, dto.SubTasks);
            // Set after ApplySubTasks, so the merged task is not queued for a push.
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        // Runs once after the whole list is merged, before the single save.
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        // The local list is read after the save, so tasks added by this pull are included.
        await ReconcileDeletedOnServerAsync(
            await db.Tasks.Where(t => t.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

    // ------------------------------------------------------------ sticky notes

    private async Task SyncStickyNotesAsync(AppDbContext db, int userId, string token)
    {
        // Sticky notes follow the same push, delete, pull and reconcile order as folders and
        // tasks.
        var dirty = await db.StickyNotes.Where(n => n.UserId == userId && n.SyncDirty).ToListAsync();
        foreach (var n in dirty)
        {
            try
            {
                // A note can point at a folder, a task and a project at once; each reference is
                // resolved separately and may be null.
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
                // The path segment "sticky-notes" is used for update, create, delete and list
                // alike.
                if (n.SyncEverSynced)
                {
                    dto.Id = null; await _client.UpdateAsync("sticky-notes", n.SyncUid, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(() => _client.CreateAsync("sticky-notes", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("sticky-notes", n.SyncUid, dto, token); });
                }
                // Only notes whose push returned are marked clean here.
                n.SyncDirty = false; n.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        // The entity type string "stickyNote" differs from the path segment "sticky-notes".
        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "stickyNote").ToListAsync();
        foreach (var del in deletes)
        {
            try { await _client.DeleteAsync("sticky-notes", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<StickyNoteSyncDto> remote;
        // A failed listing ends the pass after the pushes and deletes are saved.
        try { remote = await _client.ListAsync<StickyNoteSyncDto>("sticky-notes", token); }
        catch { return; }

        // Notes that were dirty or queued for delete at the start are excluded from the pull.
        var untouchable = UidSet(dirty.Select(n => n.SyncUid), deletes.Select(d => d.SyncUid));
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null)
            .Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        var taskByUid = await db.Tasks.Where(t => t.UserId == userId && t.SyncUid != null)
            .Select(t => new { t.Id, t.SyncUid }).ToListAsync();
        var projectByUid = await db.Projects.Where(p => p.UserId == userId && p.SyncUid != null)
            .Select(p => new { p.Id, p.SyncUid }).ToListAsync();
        // All three maps are built before the loop, from rows that already have a SyncUid.
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var taskIds = taskByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var projectIds = projectByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        foreach (var dto in remote)
        {
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            // Matched by user and uid, as in the other passes.
            var local = await db.StickyNotes.FirstOrDefaultAsync(n => n.UserId == userId && n.SyncUid == dto.Id);
            if (local == null) { local = new StickyNote { UserId = userId, SyncUid = dto.Id }; db.StickyNotes.Add(local); }
            // Title, content, color and UpdatedAt fall back to the local value on null; Category
            // is copied as sent, so a null category clears it.
            local.Title = dto.Title ?? local.Title; local.Content = dto.Content ?? local.Content;
            local.Color = dto.Color ?? local.Color; local.Category = dto.Category;
            local.UpdatedAt = dto.UpdatedAt ?? local.UpdatedAt;
            // The placement values are copied as sent, so the server layout always replaces the
            // local one.
            local.PlacementLeft = dto.PlacementLeft; local.PlacementTop = dto.PlacementTop;
            local.PlacementWidth = dto.PlacementWidth; local.PlacementHeight = dto.PlacementHeight;
            // Each of the three links is rebuilt on its own; a null uid clears only that link.
            local.FolderId = dto.FolderUid != null ? folderIds.GetValueOrDefault(dto.FolderUid) : null;
            local.TaskId = dto.TaskUid != null ? taskIds.GetValueOrDefault(dto.TaskUid) : null;
            local.ProjectId = dto.ProjectUid != null ? projectIds.GetValueOrDefault(dto.ProjectUid) : null;
            // The note is marked clean and ever-synced after every field is applied.
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        // Reconcile gets every note of the user, not only the ones touched in this pass.
        await ReconcileDeletedOnServerAsync(
            await db.StickyNotes.Where(n => n.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

    // ------------------------------------------------------------- time entries

    private async Task SyncTimeEntriesAsync(AppDbContext db, int userId, string token)
    {
        // Time entries are pushed before being pulled, like the other tables.
        var dirty = await db.TimeEntries.Where(e => e.UserId == userId && e.SyncDirty).ToListAsync();
        foreach (var e in dirty)
        {
            try
            {
                // The entry carries task, project and folder links as uids, alongside copies of
                // fields such as TaskTitle and TechnologyComponent.
                var dto = new TimeEntrySyncDto
                {
                    Id = e.SyncUid, ClockifyId = e.ClockifyId, UpdatedAt = e.UpdatedAt, MinutesSpent = e.MinutesSpent,
                    EntryType = e.EntryType, TaskTitle = e.TaskTitle, TechnologyComponent = e.TechnologyComponent,
                    StartTime = e.StartTime, EndTime = e.EndTime,
                    TaskUid = await ResolveUidAsync<TaskItem>(db, userId, e.TaskId),
                    ProjectUid = await ResolveUidAsync<Project>(db, userId, e.ProjectId),
                    FolderUid = await ResolveUidAsync<Folder>(db, userId, e.FolderId)
                };
                // Entries that reached the server before always go out as updates.
                if (e.SyncEverSynced)
                {
                    dto.Id = null; await _client.UpdateAsync("time-entries", e.SyncUid, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(() => _client.CreateAsync("time-entries", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("time-entries", e.SyncUid, dto, token); });
                }
                // A failed push leaves the entry dirty.
                e.SyncDirty = false; e.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        // Only outbox rows typed "timeEntry" are deleted through this endpoint.
        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "timeEntry").ToListAsync();
        foreach (var del in deletes)
        {
            try { await _client.DeleteAsync("time-entries", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<TimeEntrySyncDto> remote;
        // A failed listing returns before any merge.
        try { remote = await _client.ListAsync<TimeEntrySyncDto>("time-entries", token); }
        catch { return; }

        // Dirty and queued-delete uids are kept out of the pull.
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

        // Each server entry is matched by uid and updated in place or added.
        foreach (var dto in remote)
        {
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            var local = await db.TimeEntries.FirstOrDefaultAsync(e => e.UserId == userId && e.SyncUid == dto.Id);
            if (local == null) { local = new TimeEntry { UserId = userId, SyncUid = dto.Id }; db.TimeEntries.Add(local); }
            // UpdatedAt falls back to the local value on null; the link field next to it is copied
            // as sent.
            local.ClockifyId = dto.ClockifyId; local.UpdatedAt = dto.UpdatedAt ?? local.UpdatedAt;
            // MinutesSpent is copied as sent, so the server total replaces the local one.
            local.MinutesSpent = dto.MinutesSpent; local.EntryType = dto.EntryType;
            local.TaskTitle = dto.TaskTitle; local.TechnologyComponent = dto.TechnologyComponent;
            // Both times keep the local value when the server sends null, so an entry's start and
            // end are never cleared by a pull.
            local.StartTime = dto.StartTime ?? local.StartTime; local.EndTime = dto.EndTime ?? local.EndTime;
            // A null task uid clears the local task link.
            local.TaskId = dto.TaskUid != null ? taskIds.GetValueOrDefault(dto.TaskUid) : null;
            local.ProjectId = dto.ProjectUid != null ? projectIds.GetValueOrDefault(dto.ProjectUid) : null;
            local.FolderId = dto.FolderUid != null ? folderIds.GetValueOrDefault(dto.FolderUid) : null;
            // Marked clean so the pulled values are not pushed back.
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        // Called once after the loop, before the save.
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        // Entries pushed or deleted this pass stay in the set passed to reconcile.
        await ReconcileDeletedOnServerAsync(
            await db.TimeEntries.Where(e => e.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

    // -------------------------------------------------- paused time sessions

    /// <summary>Pushes and pulls the paused timer sessions like the other tables.</summary>
    private async Task SyncPausedTimeSessionsAsync(AppDbContext db, int userId, string token)
    {
        // Paused sessions go through the same four steps; timer state is sent as stored.
        var dirty = await db.PausedTimeSessions.Where(s => s.UserId == userId && s.SyncDirty).ToListAsync();
        foreach (var s in dirty)
        {
            try
            {
                // Elapsed time is sent in seconds together with the active start time in UTC.
                var dto = new PausedTimeSessionSyncDto
                {
                    Id = s.SyncUid, IsTimerActive = s.IsTimerActive, ActiveTimerStartUtc = s.ActiveTimerStartUtc,
                    ElapsedSeconds = s.ElapsedSeconds, IsFocusMode = s.IsFocusMode, UpdatedAt = s.UpdatedAt, Title = s.Title,
                    TaskUid = await ResolveUidAsync<TaskItem>(db, userId, s.TaskId),
                    ProjectUid = await ResolveUidAsync<Project>(db, userId, s.ProjectId),
                    FolderUid = await ResolveUidAsync<Folder>(db, userId, s.FolderId)
                };
                // A session that reached the server before always takes the update path.
                if (s.SyncEverSynced)
                {
                    dto.Id = null; await _client.UpdateAsync("paused-time-sessions", s.SyncUid, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(() => _client.CreateAsync("paused-time-sessions", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("paused-time-sessions", s.SyncUid, dto, token); });
                }
                // Only sessions whose push returned lose the dirty flag.
                s.SyncDirty = false; s.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        // The entity type string here is "pausedTimeSession".
        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "pausedTimeSession").ToListAsync();
        foreach (var del in deletes)
        {
            try { await _client.DeleteAsync("paused-time-sessions", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<PausedTimeSessionSyncDto> remote2;
        // The list is held in remote2, which is also what the reconcile call below reads.
        try { remote2 = await _client.ListAsync<PausedTimeSessionSyncDto>("paused-time-sessions", token); }
        catch { return; }

        // Sessions dirty or queued for delete at the start are not overwritten by the pull.
        var untouchable = UidSet(dirty.Select(s => s.SyncUid), deletes.Select(d => d.SyncUid));
        var taskByUid = await db.Tasks.Where(t => t.UserId == userId && t.SyncUid != null).Select(t => new { t.Id, t.SyncUid }).ToListAsync();
        var projectByUid = await db.Projects.Where(p => p.UserId == userId && p.SyncUid != null).Select(p => new { p.Id, p.SyncUid }).ToListAsync();
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null).Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        var taskIds = taskByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var projectIds = projectByUid.ToDictionary(x => x.SyncUid!, x => x.Id);
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        // Each server session is merged into the matching local row or added as a new one.
        foreach (var dto in remote2)
        {
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            var local = await db.PausedTimeSessions.FirstOrDefaultAsync(s => s.UserId == userId && s.SyncUid == dto.Id);
            if (local == null) { local = new PausedTimeSession { UserId = userId, SyncUid = dto.Id }; db.PausedTimeSessions.Add(local); }
            // The timer flag and start time are copied as sent, so a null start time from the
            // server clears the local one.
            local.IsTimerActive = dto.IsTimerActive;
            local.ActiveTimerStartUtc = dto.ActiveTimerStartUtc;
            local.ElapsedSeconds = dto.ElapsedSeconds; local.IsFocusMode = dto.IsFocusMode;
            // UpdatedAt keeps the local value on null; Title is copied as sent.
            local.UpdatedAt = dto.UpdatedAt ?? local.UpdatedAt; local.Title = dto.Title;
            // Each link is rebuilt on its own; a null uid clears only that link.
            local.TaskId = dto.TaskUid != null ? taskIds.GetValueOrDefault(dto.TaskUid) : null;
            local.ProjectId = dto.ProjectUid != null ? projectIds.GetValueOrDefault(dto.ProjectUid) : null;
            local.FolderId = dto.FolderUid != null ? folderIds.GetValueOrDefault(dto.FolderUid) : null;
            // The merged session is marked clean and ever-synced.
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        // Called after every session is applied, before the save.
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        // The set passed on joins the server uids with the skip set.
        await ReconcileDeletedOnServerAsync(
            await db.PausedTimeSessions.Where(s => s.UserId == userId).ToListAsync(), db,
            UidSet(remote2.Select(r => r.Id), untouchable));
    }

    // ------------------------------------------------------------ folder files

    /// <summary>Syncs the folder file records; the files' contents are not synced.</summary>
    private async Task SyncFolderFilesAsync(AppDbContext db, int userId, string token)
    {
        // Only the record fields are sent; the file itself does not travel.
        var dirty = await db.FolderFiles.Where(f => f.UserId == userId && f.SyncDirty).ToListAsync();
        foreach (var f in dirty)
        {
            try
            {
                // FilePath and OriginalPath are sent as strings, with the folder link as a uid.
                var dto = new FolderFileSyncDto
                {
                    Id = f.SyncUid, Label = f.Label, FilePath = f.FilePath,
                    OriginalPath = f.OriginalPath, UploadedAt = f.UploadedAt,
                    FolderUid = await ResolveUidAsync<Folder>(db, userId, f.FolderId)
                };
                // Records that reached the server before go out as updates.
                if (f.SyncEverSynced)
                {
                    dto.Id = null; await _client.UpdateAsync("folder-files", f.SyncUid, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(() => _client.CreateAsync("folder-files", dto, token),
                        () => { dto.Id = null; return _client.UpdateAsync("folder-files", f.SyncUid, dto, token); });
                }
                // A failed push keeps the record dirty.
                f.SyncDirty = false; f.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        // Only outbox rows typed "folderFile" are deleted through this endpoint.
        var deletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "folderFile").ToListAsync();
        foreach (var del in deletes)
        {
            try { await _client.DeleteAsync("folder-files", del.SyncUid, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        List<FolderFileSyncDto> remote;
        // A failed listing returns before any merge or reconcile.
        try { remote = await _client.ListAsync<FolderFileSyncDto>("folder-files", token); }
        catch { return; }

        // Records dirty or queued for delete at the start are skipped in the pull.
        var untouchable = UidSet(dirty.Select(f => f.SyncUid), deletes.Select(d => d.SyncUid));
        // Folder files link only to folders, so only the folder map is built.
        var folderByUid = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null).Select(f => new { f.Id, f.SyncUid }).ToListAsync();
        var folderIds = folderByUid.ToDictionary(x => x.SyncUid!, x => x.Id);

        foreach (var dto in remote)
        {
            // A null id or a uid in the skip set is skipped.
            if (dto.Id == null || untouchable.Contains(dto.Id)) continue;
            var local = await db.FolderFiles.FirstOrDefaultAsync(f => f.UserId == userId && f.SyncUid == dto.Id);
            if (local == null) { local = new FolderFile { UserId = userId, SyncUid = dto.Id }; db.FolderFiles.Add(local); }
            // Every text field and UploadedAt keeps the local value on null. For example, a null
            // FilePath from the server leaves the local path as it was.
            local.Label = dto.Label ?? local.Label; local.FilePath = dto.FilePath ?? local.FilePath;
            local.OriginalPath = dto.OriginalPath ?? local.OriginalPath;
            local.UploadedAt = dto.UploadedAt ?? local.UploadedAt;
            // A null folder uid clears the local folder link.
            local.FolderId = dto.FolderUid != null ? folderIds.GetValueOrDefault(dto.FolderUid) : null;
            // The merged record is marked clean so it is not pushed back.
            local.SyncDirty = false; local.SyncEverSynced = true;
        }
        // Called after all records are applied, before the save.
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        // Reconcile runs last, after the merge is saved, with every folder file of the user.
        await ReconcileDeletedOnServerAsync(
            await db.FolderFiles.Where(f => f.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), untouchable));
    }

}
