/*
 * Synchronises one user's folder files with the server in three saved phases: dirty local records
 * (and their stored content) are pushed, queued local deletions are sent, then the server list is
 * pulled and applied, downloading content where needed. Folders are referenced by their sync uids,
 * translated in both directions by two maps built first. Uids pushed or queued for deletion in
 * this run are skipped when pulling, so server data does not overwrite them. The live local files
 * and the combined uid set are then handed to ReconcileDeletedOnServerAsync.
 */
using System.IO;
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public partial class DataSyncEngine
{
    private async Task SyncUserFilesAsync(AppDbContext db, int userId, string? token)
    {
        // Folders without a SyncUid are left out, so files inside them travel with a null
        // FolderId.
        var folderUidById = await db.Folders.Where(f => f.UserId == userId && f.SyncUid != null)
            .Select(f => new { f.Id, f.SyncUid }).ToDictionaryAsync(x => x.Id, x => x.SyncUid);
        // ToDictionary throws on duplicate keys, so each folder SyncUid must be unique for the
        // user.
        var folderIdByUid = folderUidById.ToDictionary(kv => kv.Value!, kv => kv.Key);

        // Lokale Änderungen hochschieben.
        var dirty = await db.FolderFiles.Where(f => f.UserId == userId && f.SyncDirty && f.DeletedAt == null).ToListAsync();
        foreach (var file in dirty)
        {
            try
            {
                var dto = new FolderFileSyncDto
                {
                    Id = file.SyncUid, // Eigene ID nur beim Anlegen (vgl. Ordner-Push).
                    FolderId = file.FolderId is { } fid && folderUidById.TryGetValue(fid, out var fuid) ? fuid : null,
                    Name = file.Name,
                    Extension = file.Extension,
                    Size = file.Size,
                    IsFavorite = file.IsFavorite,
                    TagColor = file.TagColor,
                };
                // For a record the server already has, Id is cleared; the record is addressed by
                // SyncUid in the update path instead.
                if (file.SyncEverSynced)
                {
                    dto.Id = null;
                    await _client.UpdateAsync("folder-files", file.SyncUid!, dto, token);
                }
                else
                {
                    // A never-synced file hands both a create and an update call to
                    // CreateOrUpdateAsync.
                    await CreateOrUpdateAsync(
                        () => _client.CreateAsync("folder-files", dto, token),
                        () => _client.UpdateAsync("folder-files", file.SyncUid!, dto, token));
                }

                // Flags are cleared only after a successful call; on an exception the catch skips
                // the file, so it stays dirty and its content is not uploaded.
                file.SyncDirty = false;
                file.SyncEverSynced = true;
            }
            catch
            {
                continue;
            }

            // Lokalen Inhalt nachreichen; verlinkte Dateien bleiben außen vor.
            if (string.IsNullOrEmpty(file.LinkedPath) && file.SyncContentDirty)
            {
                try
                {
                    var storedPath = FileStore.PathOf(file);
                    // A missing stored file leaves SyncContentDirty set, so the upload is tried
                    // again next run.
                    if (File.Exists(storedPath))
                    {
                        await _client.UploadFileContentAsync("folder-files", file.SyncUid!, storedPath, token);
                        file.SyncContentDirty = false;
                    }
                }
                catch { }
            }
        }
        await db.SaveChangesAsync();

        // Lokale Löschungen nachziehen.
        var fileUidDeletes = await db.SyncDeleteOutbox.Where(o => o.UserId == userId && o.EntityType == "file").ToListAsync();
        foreach (var del in fileUidDeletes)
        {
            // An outbox entry is removed only after the server delete succeeds; failed ones stay
            // queued.
            try { await _client.DeleteAsync("folder-files", del.SyncUid!, token); db.SyncDeleteOutbox.Remove(del); }
            catch { }
        }
        await db.SaveChangesAsync();

        // Fehlendes/Neues vom Server ziehen.
        List<FolderFileSyncDto> remote;
        // If listing fails, pull and reconciliation are skipped; the earlier phases are already
        // saved.
        try { remote = await _client.ListAsync<FolderFileSyncDto>("folder-files", token); } catch { return; }

        // This includes dirty files whose push failed, so they are not overwritten either.
        var localUidsKeep = UidSet(dirty.Select(f => f.SyncUid), fileUidDeletes.Select(d => d.SyncUid));
        foreach (var dto in remote)
        {
            if (dto.Id == null || localUidsKeep.Contains(dto.Id)) continue;

            var file = await db.FolderFiles.FirstOrDefaultAsync(f => f.UserId == userId && f.SyncUid == dto.Id);
            bool isNew = file == null;
            if (file == null)
            {
                file = new FolderFile { UserId = userId, SyncUid = dto.Id };
                db.FolderFiles.Add(file);
            }

            // Null fields keep the local value, except TagColor and FolderId, which take null; an
            // unknown folder uid also gives null.
            file.Name = dto.Name ?? file.Name;
            file.Extension = dto.Extension ?? file.Extension;
            if (dto.Size is { } size) file.Size = size;
            if (dto.IsFavorite is { } fav) file.IsFavorite = fav;
            file.TagColor = dto.TagColor;
            file.FolderId = dto.FolderId != null && folderIdByUid.TryGetValue(dto.FolderId, out var localFid) ? localFid : null;
            file.SyncDirty = false;
            file.SyncEverSynced = true;

            // Datei-Inhalt für neue Einträge nachladen, und für solche, deren Download noch aussteht.
            if ((isNew || file.StoredName.Length == 0) && dto.ContentUploaded == true)
            {
                try
                {
                    // Each download gets a fresh random slot directory; GetFileName drops
                    // directory parts, e.g. "../x.txt" becomes "x.txt".
                    var slot = Guid.NewGuid().ToString("N");
                    var leafName = Path.GetFileName(file.Name);
                    var relative = Path.Combine(slot, leafName);
                    var slotDir = Path.GetFullPath(Path.Combine(FileStore.DirFor(userId), slot));
                    var fullPath = Path.GetFullPath(Path.Combine(slotDir, leafName));
                    // An empty leaf or a path resolving outside the slot skips this entry.
                    if (string.IsNullOrEmpty(leafName)
                        || !string.Equals(Path.GetDirectoryName(fullPath), slotDir, StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }
                    var content = await _client.DownloadFileContentAsync("folder-files", dto.Id, token);
                    Directory.CreateDirectory(slotDir);
                    await File.WriteAllBytesAsync(fullPath, content);
                    // A non-empty StoredName stops later runs from downloading again; on failure
                    // it stays empty and is retried.
                    file.StoredName = relative;
                    file.SyncContentDirty = false;
                }
                catch { }
            }
        }

        MarkRemoteChangesIfPending(db);

        await db.SaveChangesAsync();
        // The uid set also holds the uids skipped above, not only those the server listed.
        await ReconcileDeletedOnServerAsync(await db.FolderFiles.Where(f => f.UserId == userId && f.DeletedAt == null).ToListAsync(), db,
            UidSet(remote.Select(r => r.Id), localUidsKeep));

    }
}
