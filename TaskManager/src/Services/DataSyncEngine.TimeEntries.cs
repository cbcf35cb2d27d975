/*
 * Two-way sync of one user's time entries with the server, in four ordered phases: upload dirty
 * local rows, send queued deletes, pull the server list into local rows, then reconcile local rows
 * against the server's uids. Tasks are matched through their sync uid, both to fill outgoing
 * entries and to resolve incoming ones. Each phase saves before the next, so later queries see
 * earlier changes.
 */
using System.Collections.Generic;
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public partial class DataSyncEngine
{
    private async Task SyncTimeEntriesAsync(int userId, string token, AppDbContext db)
    {
        // Time entries reference their task by the task's sync_uid on the server.
        var taskUidById = await db.Tasks
            .Where(t => t.UserId == userId && t.SyncUid != null)
            .Select(t => new { t.Id, t.SyncUid })
            .ToDictionaryAsync(x => x.Id, x => x.SyncUid!);
        // Reverse map from uid to local task id; a uid held by two tasks makes ToDictionary throw.
        var taskIdByUid = taskUidById.ToDictionary(kv => kv.Value, kv => kv.Key);

        // ===== UPLOAD dirty local entries =====
        var dirty = await db.TimeEntries
            .Where(e => e.UserId == userId && e.SyncDirty)
            .ToListAsync();
        // An entry that fails to upload keeps SyncDirty set, so the next pass retries it.
        foreach (var entry in dirty)
        {
            try
            {
                var dto = new TimeEntrySyncDto
                {
                    Id = entry.SyncUid,
                    TaskId = taskUidById.TryGetValue(entry.TaskId, out var taskUid) ? taskUid : null,
                    StartedAt = entry.StartedAt,
                    EndedAt = entry.EndedAt
                };
                if (entry.SyncEverSynced)
                {
                    // On update the uid goes as the route argument, so the body carries no Id.
                    dto.Id = null;
                    await _client.UpdateAsync("time-entries", entry.SyncUid, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(
                        () => _client.CreateAsync("time-entries", dto, token),
                        () => _client.UpdateAsync("time-entries", entry.SyncUid, dto, token));
                }
                entry.SyncDirty = false;
                entry.SyncEverSynced = true;
            }
            catch { }
        }
        await db.SaveChangesAsync();

        // ===== DRAIN delete outbox =====
        var pendingDeletes = await db.SyncDeleteOutbox
            .Where(o => o.UserId == userId && o.EntityType == "time_entry")
            .ToListAsync();
        foreach (var del in pendingDeletes)
        {
            try
            {
                // The outbox row is removed only after the delete call succeeds.
                await _client.DeleteAsync("time-entries", del.SyncUid, token);
                db.SyncDeleteOutbox.Remove(del);
            }
            catch { }
        }
        await db.SaveChangesAsync();

        // ===== PULL the server's current state =====
        List<TimeEntrySyncDto> serverRows;
        // If listing fails, the method returns before pull and reconcile, so no local row is
        // removed.
        try { serverRows = await _client.ListAsync<TimeEntrySyncDto>("time-entries", token); }
        catch { return; }

        // Uids uploaded or queued for deletion in this pass are skipped below, so a pending delete
        // is not re-added from the server copy.
        var locallySentUids = UidSet(new[]
        {
            dirty.Select(e => e.SyncUid),
            pendingDeletes.Select(d => d.SyncUid)
        });

        foreach (var dto in serverRows)
        {
            if (dto.Id == null || locallySentUids.Contains(dto.Id)) continue;
            var taskUid = dto.TaskId;
            // Rows whose task is unknown locally are ignored.
            if (taskUid == null || !taskIdByUid.TryGetValue(taskUid, out var taskId)) continue;

            var entry = await db.TimeEntries
                .FirstOrDefaultAsync(e => e.UserId == userId && e.SyncUid == dto.Id);
            if (entry == null)
            {
                entry = new TimeEntry { UserId = userId, SyncUid = dto.Id, TaskId = taskId };
                db.TimeEntries.Add(entry);
            }
            entry.TaskId = taskId;
            // StartedAt is kept when the server sends none, while EndedAt is always copied, so a
            // null clears it.
            if (dto.StartedAt.HasValue)
            {
                entry.StartedAt = dto.StartedAt.Value;
            }
            entry.EndedAt = dto.EndedAt;
            entry.SyncDirty = false;
            entry.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();

        // ===== RECONCILE: drop local rows the server no longer has =====
        var localEntries = await db.TimeEntries
            .Where(e => e.UserId == userId)
            .ToListAsync();
        // Local rows survive if their uid is in the server list or was sent in this pass.
        await ReconcileDeletedOnServerAsync(localEntries, db, UidSet(new[]
        {
            serverRows.Select(r => r.Id),
            locallySentUids
        }));
    }
}
