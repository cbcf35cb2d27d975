/*
 * Synchronises the user's sticky notes with the server's "sticky-notes" resource in three stages:
 * push locally dirty notes, send queued deletions, then pull the remote list and merge it into
 * local rows. Local folder and project ids are translated to and from their sync uids through
 * dictionaries built at the start. Push and deletes run before the pull, and the uids they touched
 * are skipped while merging, so stale server copies cannot overwrite pending local edits or bring
 * back deleted notes. A failure on one note is swallowed so that note stays queued for the next
 * cycle.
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
    // Sticky notes.
    private async Task SyncNotesAsync(int userId, string? token, AppDbContext db)
    {
        // Only projects and folders that already have a SyncUid are mapped, so a note linked to an
        // unsynced one is pushed with a null ProjectId or FolderId.
        var projectUidById = await db.Projects
            .Where(p => p.UserId == userId && p.SyncUid != null)
            .Select(p => new { p.Id, p.SyncUid }).ToDictionaryAsync(x => x.Id, x => x.SyncUid!);
        var folderUidById = await db.Folders
            .Where(f => f.UserId == userId && f.SyncUid != null)
            .Select(f => new { f.Id, f.SyncUid }).ToDictionaryAsync(x => x.Id, x => x.SyncUid!);
        // The inverse maps need SyncUid values to be unique per user, since ToDictionary throws on
        // a duplicate key.
        var projIdByUid = projectUidById.ToDictionary(kv => kv.Value, kv => kv.Key);
        var foldIdByUid = folderUidById.ToDictionary(kv => kv.Value, kv => kv.Key);

        var dirty = await db.StickyNotes.Where(n => n.UserId == userId && n.SyncDirty).ToListAsync();
        foreach (var note in dirty)
        {
            try
            {
                var dto = new StickyNoteSyncDto
                {
                    Id = note.SyncUid,
                    Title = note.Title,
                    Content = note.Content,
                    Color = note.Color,
                    FolderId = note.FolderId is int fl && folderUidById.TryGetValue(fl, out var fu) ? fu : null,
                    ProjectId = note.ProjectId is int pl && projectUidById.TryGetValue(pl, out var pu) ? pu : null,
                    DueDate = note.DueDate,
                    SortOrder = note.SortOrder,
                    PosX = note.Left,
                    PosY = note.Top,
                    Width = note.Width,
                    Height = note.Height,
                    ContentRichXaml = note.ContentRichXaml,
                    LinkUrl = note.LinkUrl,
                    LinkLabel = note.LinkLabel,
                    LinkColor = note.LinkColor,
                };
                // Already-synced notes go straight to update, and the Id is cleared from the body
                // because the uid is passed separately as the resource key.
                if (note.SyncEverSynced)
                {
                    dto.Id = null;
                    await _client.UpdateAsync<StickyNoteSyncDto>("sticky-notes", note.SyncUid!, dto, token);
                }
                else
                {
                    // First-time notes go through CreateOrUpdateAsync with both a create and an
                    // update delegate, and that helper decides which one runs.
                    await CreateOrUpdateAsync(
                        () => _client.CreateAsync<StickyNoteSyncDto, StickyNoteSyncDto>("sticky-notes", dto, token),
                        () => _client.UpdateAsync<StickyNoteSyncDto>("sticky-notes", note.SyncUid!, dto, token));
                }
                // These flags are cleared only after the server call succeeds; if it throws, the
                // note stays dirty and is retried.
                note.SyncDirty = false;
                note.SyncEverSynced = true;
            }
            catch { /* retry next cycle */ }
        }
        await db.SaveChangesAsync();

        var dels = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "note").ToListAsync();
        foreach (var d in dels)
        {
            // An outbox row is removed only after its delete succeeds, so failed deletes are sent
            // again on a later cycle.
            try { await _client.DeleteAsync("sticky-notes", d.SyncUid, token); db.SyncDeleteOutbox.Remove(d); }
            catch { /* retry later */ }
        }
        await db.SaveChangesAsync();

        List<StickyNoteSyncDto> remote;
        // If the list cannot be fetched, the merge and reconcile stages are skipped, but the push
        // results are already saved.
        try { remote = await _client.ListAsync<StickyNoteSyncDto>("sticky-notes", token); }
        catch { return; }
        // Every dirty note is skipped here, including those pushed successfully this cycle, along
        // with every queued delete.
        var skipUids = UidSet(dirty.Select(n => n.SyncUid), dels.Select(d => d.SyncUid));
        foreach (var dto in remote)
        {
            if (dto.Id == null || skipUids.Contains(dto.Id)) continue;
            var note = await db.StickyNotes.FirstOrDefaultAsync(n => n.UserId == userId && n.SyncUid == dto.Id);
            if (note == null)
            {
                note = new StickyNote { UserId = userId, SyncUid = dto.Id };
                db.StickyNotes.Add(note);
            }
            // A null remote field keeps the local value rather than clearing it.
            note.Title = dto.Title ?? note.Title;
            note.Content = dto.Content ?? note.Content;
            note.Color = dto.Color ?? note.Color;
            // The link changes only when the remote uid maps to a known local row, so a null or
            // unknown uid leaves the local folder or project unchanged.
            if (dto.FolderId != null && foldIdByUid.TryGetValue(dto.FolderId, out var fi)) note.FolderId = fi;
            if (dto.ProjectId != null && projIdByUid.TryGetValue(dto.ProjectId, out var pi)) note.ProjectId = pi;
            // A remote date always wins, but a null remote date never clears a local one.
            if (dto.DueDate.HasValue || !note.DueDate.HasValue) note.DueDate = dto.DueDate;
            if (dto.SortOrder.HasValue) note.SortOrder = dto.SortOrder.Value;
            if (dto.PosX.HasValue) note.Left = dto.PosX.Value;
            if (dto.PosY.HasValue) note.Top = dto.PosY.Value;
            if (dto.Width.HasValue) note.Width = dto.Width.Value;
            if (dto.Height.HasValue) note.Height = dto.Height.Value;
            // Do not replace a good local rich body with an empty or broken payload.
            if (HasRenderableRichContent(dto.ContentRichXaml) || !HasRenderableRichContent(note.ContentRichXaml))
                note.ContentRichXaml = dto.ContentRichXaml;
            // A blank remote link value is applied only when the local one is blank too; for
            // example, a remote "" leaves a filled local URL in place.
            if (!string.IsNullOrWhiteSpace(dto.LinkUrl) || string.IsNullOrWhiteSpace(note.LinkUrl))
                note.LinkUrl = dto.LinkUrl;
            if (!string.IsNullOrWhiteSpace(dto.LinkLabel) || string.IsNullOrWhiteSpace(note.LinkLabel))
                note.LinkLabel = dto.LinkLabel;
            if (!string.IsNullOrWhiteSpace(dto.LinkColor) || string.IsNullOrWhiteSpace(note.LinkColor))
                note.LinkColor = dto.LinkColor;
            note.SyncDirty = false; note.SyncEverSynced = true;
        }
        MarkRemoteChangesIfPending(db);
        await db.SaveChangesAsync();

        // Skipped uids are added to the remote ids, so notes pushed or deleted this cycle count as
        // present even when the fetched list lacks them.
        await ReconcileDeletedOnServerAsync(
            await db.StickyNotes.Where(n => n.UserId == userId).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), skipUids));
    }
}
