/*
 * Syncs the signed-in user's tasks with the server's "tasks" collection in three phases over one
 * AppDbContext: it pushes locally changed tasks, sends queued task deletions, then pulls the
 * server list and merges it into local rows. Project and folder links travel as sync uids, so both
 * directions translate local integer ids through dictionaries built at the start. A failed push or
 * delete is swallowed, which leaves that item flagged for a later run. A failed list call ends the
 * run after the pushes are saved.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public partial class DataSyncEngine
{
    /// <summary>
    /// Task sync for the signed-in user. Dirty tasks and pending task deletes are
    /// pushed first, then tasks are pulled from the server. Tasks still dirty
    /// locally, or edited locally after the server copy, are not overwritten,
    /// and blank server values do not replace filled local ones.
    /// </summary>
    private async Task SyncTasksAsync(int userId, string token, AppDbContext db)
    {
        // Only projects with a SyncUid are mapped, so a task whose project has no uid is pushed
        // with a null ProjectId.
        var projectIdToUid = await db.Projects
            .Where(p => p.UserId == userId && p.SyncUid != null)
            .Select(p => new { p.Id, p.SyncUid })
            .ToDictionaryAsync(x => x.Id, x => x.SyncUid!);
        var folderIdToUid = await db.Folders
            .Where(f => f.UserId == userId && f.SyncUid != null)
            .Select(f => new { f.Id, f.SyncUid })
            .ToDictionaryAsync(x => x.Id, x => x.SyncUid!);
        // These reverse maps resolve server uids back to local ids during the pull; ToDictionary
        // throws if two rows share a SyncUid.
        var uidToProjectId = projectIdToUid.ToDictionary(kv => kv.Value, kv => kv.Key);
        var uidToFolderId = folderIdToUid.ToDictionary(kv => kv.Value, kv => kv.Key);

        // Subtasks are loaded eagerly because each DTO carries the full subtask list.
        var dirtyTasks = await db.Tasks.Include(t => t.SubTasks)
            .Where(t => t.UserId == userId && t.SyncDirty)
            .ToListAsync();
        foreach (var task in dirtyTasks)
        {
            try
            {
                // Enums are sent as ints and ReminderSound as its numeric string, which the pull
                // phase reads back with int.TryParse.
                var dto = new TaskSyncDto
                {
                    Id = task.SyncUid,
                    Title = task.Title,
                    Description = task.Description,
                    DueDate = task.DueDate,
                    Priority = (int)task.Priority,
                    Status = (int)task.Status,
                    IsCompleted = task.IsCompleted,
                    ProjectId = task.ProjectId is int proj && projectIdToUid.TryGetValue(proj, out var pu) ? pu : null,
                    FolderId = task.FolderId is int fold && folderIdToUid.TryGetValue(fold, out var fu) ? fu : null,
                    ReminderAt = task.ReminderAt,
                    ReminderSound = ((int)task.ReminderSound).ToString(),
                    Recurrence = (int)task.Recurrence,
                    RichContentXaml = task.RichContentXaml,
                    ContentSummary = task.ContentSummary ?? string.Empty,
                    UseChatContentForSummary = task.UseChatContentForSummary,
                    SubTasks = task.SubTasks.Select(s => new SubTaskSyncDto { Id = s.Id, Title = s.Title, IsCompleted = s.IsCompleted }).ToList(),
                    SortOrder = task.SortOrder,
                    LinkUrl = task.LinkUrl,
                    LinkLabel = task.LinkLabel,
                    LinkColor = task.LinkColor,
                };
                // A task the server already has gets an update, and Id is nulled so the uid
                // travels only as the route key.
                if (task.SyncEverSynced)
                {
                    dto.Id = null;
                    await _client.UpdateAsync<TaskSyncDto>("tasks", task.SyncUid!, dto, token);
                }
                else
                {
                    // A never-synced task is sent as a create, with its uid in the body; the
                    // second delegate is the update path handed to CreateOrUpdateAsync.
                    await CreateOrUpdateAsync(async () =>
                        await _client.CreateAsync("tasks", dto, token),
                        async () =>
                        {
                            dto.Id = null;
                            await _client.UpdateAsync<TaskSyncDto>("tasks", task.SyncUid!, dto, token);
                        });
                }
                // The flags are cleared only after the call returns, so a task whose call throws
                // stays dirty and is retried next run.
                task.SyncDirty = false;
                task.SyncEverSynced = true;
            }
            catch (Exception)
            {
            }
        }
        // Cleared flags are saved before the deletes run, so a later failure cannot undo them.
        await db.SaveChangesAsync();

        var pendingDeletes = await db.SyncDeleteOutbox
            .Where(o => o.UserId == userId && o.EntityType == "task")
            .ToListAsync();
        foreach (var outbox in pendingDeletes)
        {
            try
            {
                // The outbox row is removed only after the server delete succeeds, so a failed
                // delete stays queued.
                await _client.DeleteAsync("tasks", outbox.SyncUid, token);
                db.SyncDeleteOutbox.Remove(outbox);
            }
            catch (Exception)
            {
            }
        }
        await db.SaveChangesAsync();

        List<TaskSyncDto> remote;
        try
        {
            remote = await _client.ListAsync<TaskSyncDto>("tasks", token);
        }
        catch (Exception)
        {
            // Without the server list, the merge and the reconciliation are skipped, while earlier
            // pushes stay saved.
            return;
        }

        // This covers every task pushed this run, even a successful push, plus every queued
        // delete, so the pull never overwrites those tasks or brings a deleted one back.
        var pendingUids = DataSyncEngine.UidSet(dirtyTasks.Select(t => t.SyncUid), pendingDeletes.Select(d => d.SyncUid));
        foreach (var dto in remote)
        {
            if (dto.Id == null || pendingUids.Contains(dto.Id!))
                continue;
            var task = await db.Tasks.Include(t => t.SubTasks)
                .FirstOrDefaultAsync(t => t.UserId == userId && t.SyncUid == dto.Id);
            if (task == null)
            {
                task = new TaskItem { UserId = userId, SyncUid = dto.Id };
                db.Tasks.Add(task);
            }
            else
            {
                // A local edit newer than the server's UpdatedAt wins; if either timestamp is
                // missing, the server copy is applied.
                if (task.SyncDirty)
                    continue;
                var remoteUpdatedAt = dto.UpdatedAt;
                if (task.LastEditedAt.HasValue && remoteUpdatedAt.HasValue && task.LastEditedAt > remoteUpdatedAt)
                    continue;
            }
            var before = (task.Title, task.Description, task.DueDate, task.Priority, task.IsCompleted);
            // A non-blank server value always wins, and a blank one only fills a blank local
            // field: a server Title of "" leaves a local "Buy milk" as it is.
            if (!string.IsNullOrWhiteSpace(dto.Title) || string.IsNullOrWhiteSpace(task.Title))
                task.Title = dto.Title ?? task.Title;
            if (!string.IsNullOrWhiteSpace(dto.Description) || string.IsNullOrWhiteSpace(task.Description))
                task.Description = dto.Description;
            if (dto.DueDate.HasValue || task.DueDate == null)
                task.DueDate = dto.DueDate;
            // Nullable server numbers and flags are applied only when present, and the ints are
            // cast to the enums without a range check.
            if (dto.Priority is int pr) task.Priority = (TaskPriority)pr;
            if (dto.Status is int st) task.Status = (TaskState)st;
            if (dto.IsCompleted is bool ic) task.IsCompleted = ic;
            // A null or unknown project uid leaves the local link unchanged, so the pull never
            // clears it.
            if (dto.ProjectId != null && uidToProjectId.TryGetValue(dto.ProjectId, out var pid))
                task.ProjectId = pid;
            if (dto.FolderId != null && uidToFolderId.TryGetValue(dto.FolderId, out var fid))
                task.FolderId = fid;
            if (dto.ReminderAt.HasValue || task.ReminderAt == null)
                task.ReminderAt = dto.ReminderAt;
            // A missing or non-numeric sound string keeps the local reminder sound.
            if (int.TryParse(dto.ReminderSound, out var sound))
                task.ReminderSound = (ReminderSoundType)sound;
            if (dto.Recurrence is int rc) task.Recurrence = (RecurrenceType)rc;
            if (HasRenderableRichContent(dto.RichContentXaml) || !HasRenderableRichContent(task.RichContentXaml))
                task.RichContentXaml = dto.RichContentXaml;
            // A null summary leaves the local value alone, while a whitespace-only one clears it
            // to null.
            if (dto.ContentSummary != null)
                task.ContentSummary = string.IsNullOrWhiteSpace(dto.ContentSummary) ? null : dto.ContentSummary;
            if (dto.UseChatContentForSummary is bool useChat)
                task.UseChatContentForSummary = useChat;
            if (dto.SortOrder is int so) task.SortOrder = so;
            if (!string.IsNullOrWhiteSpace(dto.LinkUrl) || string.IsNullOrWhiteSpace(task.LinkUrl))
                task.LinkUrl = dto.LinkUrl;
            if (!string.IsNullOrWhiteSpace(dto.LinkLabel) || string.IsNullOrWhiteSpace(task.LinkLabel))
                task.LinkLabel = dto.LinkLabel;
            if (!string.IsNullOrWhiteSpace(dto.LinkColor) || string.IsNullOrWhiteSpace(task.LinkColor))
                task.LinkColor = dto.LinkColor;

            // The server's subtask list is handed to ApplySubTasks, together with the tracked
            // task.
            DataSyncEngine.ApplySubTasks(db, task, dto.SubTasks);
            task.SyncDirty = false;
            task.SyncEverSynced = true;

            var after = (task.Title, task.Description, task.DueDate, task.Priority, task.IsCompleted);
            // LastEditedAt is stamped only for tasks with a RemoteId, and only when one of the
            // five captured fields changed.
            if (!string.IsNullOrWhiteSpace(task.RemoteId) && !before.Equals(after))
                task.LastEditedAt = DateTime.UtcNow;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();

        // The full local list is reloaded after the save, and the server's uids plus this run's
        // pending uids go to reconciliation.
        var localTasks = await db.Tasks.Where(t => t.UserId == userId).ToListAsync();
        await ReconcileDeletedOnServerAsync(localTasks, db, DataSyncEngine.UidSet(remote.Select(r => r.Id), pendingUids));
    }
}
