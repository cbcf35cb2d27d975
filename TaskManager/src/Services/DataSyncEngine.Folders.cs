/*
 * Synchronizes one user's folders with the remote API in four ordered phases: push locally dirty
 * folders, send deletions queued in the outbox, pull the server list and merge it into local rows,
 * then reconcile local rows against the server's uids. Local rows are matched to server records by
 * SyncUid, and the id-to-uid maps built first translate ParentId between local integer ids and
 * server uids. Uids still waiting to be pushed or deleted are collected so the pull skips them and
 * unsent local edits are not overwritten.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Linq;
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services
{
    /// <summary>
    /// Handles bidirectional sync between local SQLite and the remote server API.
    /// </summary>
    public partial class DataSyncEngine
    {
        /// <summary>
        /// Folders without a SyncUid are left out of both maps, so a parent that has no uid is sent
        /// to the server as a null parent.
        /// </summary>
        public async Task SyncAllFoldersAsync(AppDbContext db, int userId, string token)
        {
            // Local folder map: id → syncUid
            var localFolders = await db.Folders
                .Where(f => f.UserId == userId && f.SyncUid != null)
                .Select(f => new { f.Id, f.SyncUid })
                .ToDictionaryAsync(x => x.Id, x => x.SyncUid);

            // syncUid → id reverse map
            var uidToId = localFolders.ToDictionary(kv => kv.Value, kv => kv.Key);

            // ── PUSH dirty folders ────────────────────────────────────────────
            var dirtyFolders = await db.Folders
                .Where(f => f.UserId == userId && f.SyncDirty)
                .ToListAsync();

            foreach (var folder in dirtyFolders)
            {
                try
                {
                    // The server receives the parent's SyncUid, not its local id; for example, a
                    // local ParentId of 7 with the map entry 7 → "abc" is sent as "abc".
                    var dto = new FolderSyncDto
                    {
                        Id = folder.SyncUid,
                        Name = folder.Name,
                        ParentId = folder.ParentId != null && localFolders.TryGetValue((int)folder.ParentId, out var pu) ? pu : null,
                        Color = folder.Color,
                        IsFavorite = folder.IsFavorite,
                        TagColor = folder.TagColor,
                        IsContainer = folder.IsContainer,
                        IconKind = folder.IconKind
                    };

                    // Folders that have never synced go through CreateOrUpdateAsync, which is
                    // given an insert call and an upsert call.
                    if (folder.SyncEverSynced)
                    {
                        // Update existing
                        dto.Id = null; // Server identifies by syncUid in URL
                        await _client.UpdateAsync("folders", folder.SyncUid!, dto, token);
                    }
                    else
                    {
                        // Create new
                        await CreateOrUpdateAsync(
                            () => _client.InsertAsync("folders", dto, token),
                            () => _client.UpsertAsync("folders", dto, token)
                        );
                    }

                    // The flags are cleared only after the remote call returns; on an exception
                    // they stay set, so the folder is pushed again on the next sync.
                    folder.SyncDirty = false;
                    folder.SyncEverSynced = true;
                }
                catch
                {
                    // Continue with other folders on error
                }
            }

            // One save persists the cleared flags for every folder pushed in the loop.
            await db.SaveChangesAsync();

            // ── PUSH outbox deletes ───────────────────────────────────────────
            var outbox = await db.SyncDeleteOutbox
                .Where(o => o.UserId == userId && o.EntityType == "folder")
                .ToListAsync();

            foreach (var op in outbox)
            {
                try
                {
                    await _client.DeleteAsync("folders", op.SyncUid, token);
                    // The outbox row is removed only after the delete succeeded; failed deletes
                    // stay queued for a later run.
                    db.SyncDeleteOutbox.Remove(op);
                }
                catch { }
            }
            await db.SaveChangesAsync();

            // ── PULL from server ──────────────────────────────────────────────
            List<FolderSyncDto> remote;
            try
            {
                remote = await _client.ListAsync<FolderSyncDto>("folders", token);
            }
            catch
            {
                // Both push phases are already saved, so only the merge and reconcile steps are
                // skipped when listing fails.
                return;
            }

            // These uids have local changes in flight, so the pull must not overwrite them.
            var pendingUids = UidSet(
                dirtyFolders.Select(f => f.SyncUid),
                outbox.Select(o => o.SyncUid));

            // This lookup is used only to test whether a parent uid exists in the remote list; a
            // parent missing from the list becomes a null ParentId.
            var byUid = remote.Where(r => r.Id != null).ToDictionary(r => r.Id!);

            foreach (var dto in remote)
            {
                if (dto.Id == null || pendingUids.Contains(dto.Id)) continue;
                var local = await db.Folders
                    .FirstOrDefaultAsync(f => f.UserId == userId && f.SyncUid == dto.Id);

                if (local == null)
                {
                    local = new Folder { UserId = userId, SyncUid = dto.Id };
                    db.Folders.Add(local);
                }

                // For Name, Color, IsFavorite and IsContainer, a null remote value keeps the local
                // value, while TagColor and IconKind take the remote value even when it is null.
                local.Name = dto.Name ?? local.Name;
                local.Color = dto.Color ?? local.Color;
                local.IsFavorite = dto.IsFavorite ?? local.IsFavorite;
                local.TagColor = dto.TagColor;
                local.IsContainer = dto.IsContainer ?? local.IsContainer;
                local.IconKind = dto.IconKind;
                // Parent resolution uses uidToId as it was built before the pull, together with
                // the folder set.
                local.ParentId = dto.ParentId != null && byUid.ContainsKey(dto.ParentId)
                    ? await ResolveLocalIdAsync(db.Folders, userId, dto.ParentId, uidToId!)
                    : null;

                // Pulled rows are marked clean so the next push does not send them back.
                local.SyncDirty = false;
                local.SyncEverSynced = true;
            }

            MarkRemoteChangesIfPending(db);
            await db.SaveChangesAsync();

            // ── RECONCILE deleted from server ─────────────────────────────────
            await ReconcileDeletedOnServerAsync(
                await db.Folders.Where(f => f.UserId == userId).ToListAsync(),
                db,
                UidSet(remote.Select(r => r.Id), pendingUids));
        }
    }
}
