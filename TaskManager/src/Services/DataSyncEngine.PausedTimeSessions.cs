using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public partial class DataSyncEngine
{
    private async Task SyncPausedTimeSessionsAsync(int userId, string token, AppDbContext db)
    {
        // Sessions reference tasks by their server UID, so the local TaskId is mapped to that UID on the
        // way up and back to a local TaskId on the way down.
        var serverTaskUids = (await db.Tasks.Where(t => t.UserId == userId && t.SyncUid != null).Select(t => new { t.Id, t.SyncUid }).ToDictionaryAsync(x => x.Id, x => x.SyncUid))!;
        // Two tasks sharing a SyncUid make ToDictionary throw.
        var taskIdByUid = serverTaskUids.ToDictionary(kv => kv.Value!, kv => kv.Key);

        var dirtySessions = await db.PausedTimeSessions.Where(p => p.UserId == userId && p.SyncDirty).ToListAsync();
        foreach (var session in dirtySessions)
        {
            try
            {
                var dto = new PausedTimeSessionSyncDto
                {
                    Id = session.SyncUid,
                    TaskId = serverTaskUids.TryGetValue(session.TaskId, out var u) ? u : null,
                    AccumulatedSeconds = session.AccumulatedSeconds,
                    PausedAt = session.PausedAt,
                };
                if (session.SyncEverSynced)
                {
                    dto.Id = null;
                    await _client.UpdateAsync("paused-time-sessions", session.SyncUid!, dto, token);
                }
                else
                {
                    await CreateOrUpdateAsync(
                        create: () => _client.CreateAsync("paused-time-sessions", dto, token),
                        update: () => _client.UpdateAsync("paused-time-sessions", session.SyncUid!, dto, token));
                }
                // Flags change only after the server call succeeds; a failed row stays dirty and
                // is retried next run.
                session.SyncDirty = false;
                session.SyncEverSynced = true;
            }
            catch { /* a bad row must not starve the rest of the collection */ }
        }
        await db.SaveChangesAsync();

        var outbox = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "paused_session").ToListAsync();
        foreach (var del in outbox)
        {
            try
            {
                await _client.DeleteAsync("paused-time-sessions", del.SyncUid, token);
                // The outbox entry goes only after the server delete succeeds.
                db.SyncDeleteOutbox.Remove(del);
            }
            catch { /* a bad row must not starve the rest of the collection */ }
        }
        await db.SaveChangesAsync();

        List<PausedTimeSessionSyncDto> remote;
        // On a failed list, stop before reconciling; otherwise an empty remote set would remove
        // every local session.
        try { remote = await _client.ListAsync<PausedTimeSessionSyncDto>("paused-time-sessions", token); }
        catch { return; }

        // Dirty sessions (pushed or not) and queued deletions are shielded from the pull, so a
        // pending local edit or delete is not overwritten or re-added from the server copy.
        var keep = UidSet(
            dirtySessions.Select(p => p.SyncUid!),
            outbox.Select(o => o.SyncUid!));
        foreach (var dto in remote)
        {
            if (dto.Id == null || keep.Contains(dto.Id)) continue;
            // A session whose task this client has no mapping for yet is skipped rather than orphaned
            // to TaskId 0; a later pull picks it up once the task is known.
            if (dto.TaskId == null || !taskIdByUid.TryGetValue(dto.TaskId, out var localTaskId)) continue;
            var row = await db.PausedTimeSessions.FirstOrDefaultAsync(p => p.UserId == userId && p.SyncUid == dto.Id);
            if (row == null) { row = new PausedTimeSession { UserId = userId, SyncUid = dto.Id, TaskId = localTaskId }; db.PausedTimeSessions.Add(row); }
            row.TaskId = localTaskId;
            // Null fields in the server copy leave the local value unchanged.
            if (dto.AccumulatedSeconds is { } acc) row.AccumulatedSeconds = acc;
            if (dto.PausedAt is { } pausedAt) row.PausedAt = pausedAt;
            row.SyncDirty = false;
            row.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();
        // Shielded UIDs count as present, so sessions whose push failed are not removed locally.
        await ReconcileDeletedOnServerAsync(
            await db.PausedTimeSessions.Where(p => p.UserId == userId).ToListAsync(),
            db, UidSet(remote.Select(r => r.Id), keep));
    }
}
