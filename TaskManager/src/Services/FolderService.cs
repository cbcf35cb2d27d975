/*
 * Manages the current user's folder tree in the database, where some folders are tied to Windows
 * directories through LinkedPath. Folders nest by ParentId under containers, which have no parent
 * and no disk link, and a missing parent falls back to the default container. Each public method
 * starts from the session's user id, and each method that saves then calls RequestSync so the sync
 * engine picks up rows marked SyncDirty. Adding under a linked parent creates the matching
 * directory, and renaming a linked folder moves its directory and rewrites the stored paths below
 * it. Deleting refuses any linked subtree and hands everything else to the trash service.
 */
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public class FolderService
{
    /// <summary>
    /// Every write in this class goes through this context and is saved with
    /// SaveChangesResilientlyAsync.
    /// </summary>
    private readonly AppDbContext _db;
    private readonly UserSession _session;
    private readonly TrashService _trash;
    /// <summary>
    /// Told to run through RequestSync after each save; the changed rows carry SyncDirty.
    /// </summary>
    private readonly DataSyncEngine _sync;

    public FolderService(AppDbContext db, UserSession session, TrashService trash, DataSyncEngine sync)
    {
        _db = db;
        _session = session;
        _trash = trash;
        _sync = sync;
    }

    /// <summary>
    /// Loads all of the user's folders in one query and computes each folder's DisplayPath in
    /// memory, so PathOf needs no further queries.
    /// </summary>
    public async Task<List<Folder>> GetAllAsync()
    {
        var userId = _session.RequireUserId();
        var all = await _db.Folders.Where(f => f.UserId == userId).ToListAsync();
        var byId = all.ToDictionary(f => f.Id);

        foreach (var f in all)
            f.DisplayPath = PathOf(f, byId);

        // A parent's path is a prefix of its children's paths, so with this ordering a parent
        // sorts ahead of its children.
        return all.OrderBy(f => f.DisplayPath, StringComparer.CurrentCultureIgnoreCase).ToList();
    }

    /// <summary>Full path string for a folder, e.g. "Claude / chat / أسبوع 3".</summary>
    private static string PathOf(Folder folder, Dictionary<int, Folder> byId)
    {
        // Walks up from the folder, putting each ancestor's name in front; for C under B under A,
        // where A has no parent, this gives "A / B / C".
        var parts = new List<string> { folder.Name };
        var seen = new HashSet<int> { folder.Id };
        var current = folder;

        // The walk stops at a folder with no parent, at a parent id that is not in the user's set,
        // or at an id already seen, so a ParentId cycle cannot loop forever.
        while (current.ParentId is { } parentId
               && byId.TryGetValue(parentId, out var parent)
               && seen.Add(parent.Id))
        {
            parts.Insert(0, parent.Name);
            current = parent;
        }

        return string.Join(" / ", parts);
    }

    /// <summary>
    /// Registers a project container. Its files are filed by project, not by folder, so
    /// it deliberately gets no Windows link and nothing happens on disk.
    /// </summary>
    public async Task<Folder> AddContainerAsync(string name, string color, string iconKind)
    {
        // A container is created with no ParentId and no LinkedPath; a blank colour or icon falls
        // back to the same defaults that AddAsync and UpdateContainerAsync use.
        var container = new Folder
        {
            Name = name,
            UserId = _session.RequireUserId(),
            Color = string.IsNullOrWhiteSpace(color) ? "#FFC83D" : color,
            IsContainer = true,
            IconKind = string.IsNullOrWhiteSpace(iconKind) ? "Harddisk" : iconKind,
            SyncUid = Guid.NewGuid().ToString(),
            SyncDirty = true
        };
        _db.Folders.Add(container);
        await _db.SaveChangesResilientlyAsync();
        // Like every write below, a fresh SyncUid and SyncDirty = true mark the row for the sync
        // engine, which is asked to run only after the save.
        _sync.RequestSync();
        return container;
    }

    public async Task UpdateContainerAsync(int containerId, string name, string color, string iconKind)
    {
        var userId = _session.RequireUserId();
        var c = await _db.Folders.FirstOrDefaultAsync(f =>
            f.Id == containerId && f.UserId == userId && f.IsContainer);
        // Returns silently when the id is unknown, belongs to another user or is not a container.
        if (c is null) return;
        c.Name = name;
        c.Color = color;
        // Only the icon gets a default here; the colour is stored exactly as given.
        c.IconKind = string.IsNullOrWhiteSpace(iconKind) ? "Harddisk" : iconKind;
        c.SyncDirty = true;
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    /// <summary>
    /// When the parent is linked to a Windows folder, its path plus the new name is where the
    /// new folder lives: the physical directory is created immediately, so the link keeps
    /// working with no manual setup.
    /// </summary>
    public async Task<Folder> AddAsync(string name, int? parentId = null, string? color = null)
    {
        var userId = _session.RequireUserId();
        // New top-level folders always live inside a container, never as a loose root.
        parentId ??= await ContainerHelper.DefaultContainerIdAsync(_db, userId);

        string? linkedPath = null;

        // The parent's link is looked up with the user filter, so a parent that is unknown or not
        // the user's yields null and no directory is created.
        var parentLinked = await _db.Folders
            .Where(f => f.Id == parentId && f.UserId == userId)
            .Select(f => f.LinkedPath)
            .FirstOrDefaultAsync();

        if (!string.IsNullOrEmpty(parentLinked))
        {
            // Fails before anything is saved, and the message carries the missing parent path.
            if (!Directory.Exists(parentLinked))
                throw new DirectoryNotFoundException(
                    $"المجلد الأصلي في ويندوز غير موجود حاليًا (قد يكون القرص مفصولًا):\n{parentLinked}");

            // Swaps each character that the platform forbids in file names for '_', then trims
            // spaces and trailing dots; on Windows, "Q1: plans." becomes "Q1_ plans".
            var safeName = new string(name.Select(ch =>
                Path.GetInvalidFileNameChars().Contains(ch) ? '_' : ch).ToArray()).Trim().TrimEnd('.');

            // A name that is empty after cleaning gets a fixed fallback directory name.
            linkedPath = Path.Combine(parentLinked, safeName.Length == 0 ? "مجلد" : safeName);
            // CreateDirectory does nothing when the directory already exists, so an existing
            // directory of that name is adopted as the link.
            Directory.CreateDirectory(linkedPath);
        }

        var folder = new Folder
        {
            Name = name,
            UserId = userId,
            LinkedPath = linkedPath,
            ParentId = parentId,
            Color = string.IsNullOrWhiteSpace(color) ? "#FFC83D" : color
        };
        folder.SyncUid = Guid.NewGuid().ToString();
        folder.SyncDirty = true;
        _db.Folders.Add(folder);
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
        return folder;
    }

    /// <summary>
    /// Resolves (and if needed creates) the folder chain an automation rule routes into.
    /// <paramref name="names"/> is a real path split on its separators, so 2026/week 5 is two
    /// entries - not one folder that happens to be called "2026/week 5" - and every level
    /// created here gets the given colour. An existing level with the same name
    /// under the same parent is reused, so seven weeks of assignments build one year folder
    /// and seven week folders rather than seven of each. The list holds the levels that
    /// were created here.
    /// </summary>
    public async Task<(Folder Leaf, List<Folder> Created)> EnsurePathAsync(
        IEnumerable<string> names, int? parentId, string? color)
    {
        // No parent means the default container, as in AddAsync; earlier calls made their levels there.
        parentId ??= await ContainerHelper.DefaultContainerIdAsync(_db, _session.RequireUserId());
        // The whole set is loaded once and each created level is appended to it, so later levels
        // in the same call can find earlier ones without another query.
        var all = await _db.Folders.Where(f => f.UserId == _session.RequireUserId()).ToListAsync();
        var created = new List<Folder>();
        Folder? current = null;

        // Names are trimmed and blank entries skipped; ["2026", " ", "week 5"] yields two levels.
        foreach (var name in names.Select(n => n.Trim()).Where(n => n.Length > 0))
        {
            // The first level goes under parentId, and each later level goes under the level
            // resolved just before it.
            var levelParentId = current?.Id ?? parentId;
            // Matching uses the current culture and ignores case, so an existing "Week 5" is
            // reused for "week 5".
            var existing = all.FirstOrDefault(f =>
                f.ParentId == levelParentId &&
                string.Equals(f.Name, name, StringComparison.CurrentCultureIgnoreCase));

            if (existing is null)
            {
                // Each new level goes through AddAsync, so it is saved on its own and gets a disk
                // directory whenever its parent is linked.
                var f = await AddAsync(name, levelParentId, color);
                all.Add(f);
                created.Add(f);
                current = f;
            }
            else
            {
                current = existing;
            }
        }

        // If every name was blank, no level was resolved and the call throws instead of returning
        // a folder.
        return (current ?? throw new ArgumentException("لا بد من اسم للمجلد.", nameof(names)), created);
    }

    public async Task UpdateAsync(int folderId, string name, string color)
    {
        var userId = _session.RequireUserId();
        var folder = await _db.Folders.FirstOrDefaultAsync(f => f.Id == folderId && f.UserId == userId);
        if (folder is null) return;

        // The directory on disk is renamed only when the name changed on a linked, non-container
        // folder that has a parent; in every other case only the database row changes.
        if (name != folder.Name && !folder.IsContainer && !string.IsNullOrEmpty(folder.LinkedPath) && folder.ParentId is { } parentId)
        {
            var parentLinked = await _db.Folders
                .Where(f => f.Id == parentId)
                .Select(f => f.LinkedPath)
                .FirstOrDefaultAsync();

            // Unlike AddAsync, the cleaned name keeps trailing dots and gets no fallback; an empty
            // result skips the rename.
            var clean = new string(name.Trim().Select(c =>
                Path.GetInvalidFileNameChars().Contains(c) ? '_' : c).ToArray());

            // The directory is moved only when it exists and sits directly inside the parent's
            // linked directory, compared ignoring case and trailing separators.
            if (!string.IsNullOrEmpty(parentLinked) && clean.Length > 0 &&
                string.Equals(Path.GetDirectoryName(folder.LinkedPath.TrimEnd('\\', '/')), parentLinked.TrimEnd('\\', '/'),
                    StringComparison.OrdinalIgnoreCase) &&
                Directory.Exists(folder.LinkedPath))
            {
                var oldPath = folder.LinkedPath.TrimEnd('\\', '/');
                var newPath = Path.Combine(parentLinked, clean);

                // The move is skipped when it would change nothing or when a directory or file
                // already holds the target path.
                if (!string.Equals(oldPath, newPath, StringComparison.OrdinalIgnoreCase)
                    && !Directory.Exists(newPath) && !File.Exists(newPath))
                {
                    try
                    {
                        Directory.Move(oldPath, newPath);

                        // The trailing separator keeps a sibling such as "D:\Work\Older" from
                        // matching the prefix of "D:\Work\Old".
                        var prefix = oldPath + Path.DirectorySeparatorChar;
                        var subFolders = await _db.Folders
                            .Where(f => f.UserId == userId && f.LinkedPath != null && f.LinkedPath.StartsWith(prefix))
                            .ToListAsync();
                        // Keeps each path's tail below the old directory: with "D:\Work\Old"
                        // renamed to "D:\Work\New", "D:\Work\Old\Sub" becomes "D:\Work\New\Sub";
                        // files are rewritten the same way.
                        foreach (var f in subFolders)
                            f.LinkedPath = newPath + Path.DirectorySeparatorChar + f.LinkedPath[prefix.Length..];

                        var filesInside = await _db.FolderFiles
                            .Where(f => f.UserId == userId && f.LinkedPath != null && f.LinkedPath.StartsWith(prefix))
                            .ToListAsync();
                        foreach (var f in filesInside)
                            f.LinkedPath = newPath + Path.DirectorySeparatorChar + f.LinkedPath[prefix.Length..];

                        // If the move throws an IOException or UnauthorizedAccessException, the
                        // stored paths stay as they were, and the new name and colour are still
                        // saved below.
                        folder.LinkedPath = newPath;
                    }
                    catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
                    {
                    }
                }
            }
        }

        folder.Name = name;
        folder.Color = color;
        folder.SyncDirty = true;
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    /// <summary>
    /// Sets the tag color on exactly the given folders of the current user and on no others.
    /// </summary>
    public async Task SetTagAsync(IEnumerable<int> folderIds, string? color)
    {
        var userId = _session.RequireUserId();
        // Materialized once so that the same list is used in the query's Contains; ids of other
        // users' folders match nothing and are ignored.
        var ids = folderIds.ToList();
        var folders = await _db.Folders.Where(f => f.UserId == userId && ids.Contains(f.Id)).ToListAsync();
        foreach (var folder in folders)
        {
            // A null colour is stored as null.
            folder.TagColor = color;
            folder.SyncDirty = true;
        }
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    public async Task SetFavoriteAsync(IEnumerable<int> folderIds, bool favorite)
    {
        var userId = _session.RequireUserId();
        var ids = folderIds.ToList();
        var folders = await _db.Folders.Where(f => f.UserId == userId && ids.Contains(f.Id)).ToListAsync();
        foreach (var folder in folders)
        {
            folder.IsFavorite = favorite;
            folder.SyncDirty = true;
        }
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    /// <summary>
    /// Moves a folder and everything nested under it. A null parent means the default
    /// container; containers themselves are never moved, and a move into the folder's own
    /// subtree is refused.
    /// </summary>
    public async Task<bool> MoveAsync(int folderId, int? newParentId)
    {
        var userId = _session.RequireUserId();
        var all = await _db.Folders.Where(f => f.UserId == userId).ToListAsync();
        var folder = all.FirstOrDefault(f => f.Id == folderId);

        // Fails when the folder is not the user's, or when an explicit target parent is not one of
        // the user's folders.
        if (folder is null || (newParentId is not null && all.All(f => f.Id != newParentId)))
            return false;

        if (folder.IsContainer)
            return false;
        // The default container is applied after the ownership check, so it is not checked against
        // the user's folders.
        newParentId ??= await ContainerHelper.DefaultContainerIdAsync(_db, userId);

        // Walks up from the target parent; with A > B > C, moving A under C visits C, then B, then
        // A, and is refused, because A would end up inside its own subtree.
        var cursor = newParentId;
        while (cursor is not null)
        {
            if (cursor == folderId) return false;
            cursor = all.FirstOrDefault(f => f.Id == cursor)?.ParentId;
        }

        // Only the moved folder's ParentId changes; its descendants keep their ParentIds and so
        // move along with it.
        folder.ParentId = newParentId;
        folder.SyncDirty = true;
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
        return true;
    }

    public async Task DeleteAsync(int folderId, bool purgeLinkedFiles = false)
    {
        var userId = _session.RequireUserId();
        var all = await _db.Folders.Where(f => f.UserId == userId).ToListAsync();
        var folder = all.FirstOrDefault(f => f.Id == folderId);
        if (folder is null) return;

        // Groups folders by parent id so the breadth-first walk below can find children without
        // extra queries; subFolders ends up ordered level by level.
        var childrenOf = all.Where(f => f.ParentId.HasValue).ToLookup(f => f.ParentId!.Value);
        var subFolders = new List<Folder>();
        var queue = new Queue<Folder>();
        queue.Enqueue(folder);
        while (queue.Count > 0)
        {
            var current = queue.Dequeue();
            foreach (var child in childrenOf[current.Id])
            {
                subFolders.Add(child);
                queue.Enqueue(child);
            }
        }

        // Checked before anything is staged or removed, so a linked folder anywhere in the subtree
        // leaves all data untouched.
        if (folder.LinkedPath is not null || subFolders.Any(f => f.LinkedPath is not null))
            throw new InvalidOperationException(
                "هذا المجلد مرتبط بمجلد أو قرص في ويندوز. افصل الربط أولًا؛ والبرنامج لا يحذف أي شيء من القرص أبدًا.");

        var ids = subFolders.Select(f => f.Id).Append(folderId).ToList();

        // Files already marked deleted are left out, so their earlier DeletedAt is not
        // overwritten.
        var files = await _db.FolderFiles
            .Where(f => f.UserId == userId && f.FolderId != null && ids.Contains(f.FolderId.Value)
                        && f.DeletedAt == null)
            .ToListAsync();

        // Tasks are loaded together with their SubTasks, so the staged tasks carry them.
        var tasks = await _db.Tasks.Include(t => t.SubTasks)
            .Where(t => t.UserId == userId && t.FolderId != null && ids.Contains(t.FolderId.Value)).ToListAsync();

        var notes = await _db.StickyNotes
            .Where(n => n.UserId == userId && n.FolderId != null && ids.Contains(n.FolderId.Value)).ToListAsync();

        // With purgeLinkedFiles set, files that point at a disk path are removed from the database
        // outright; every other file is soft-deleted.
        var filesToPurge = purgeLinkedFiles
            ? files.Where(x => !string.IsNullOrEmpty(x.LinkedPath)).ToList()
            : new List<FolderFile>();

        var filesToTrash = files.Except(filesToPurge).ToList();

        // FileFolders records each trashed file's folder id, keyed by file id.
        var members = new FolderMembers
        {
            SubFolders = subFolders,
            TaskItems = tasks,
            NoteItems = notes, 
            FileFolders = filesToTrash.ToDictionary(x => x.Id, x => x.FolderId!.Value)
        };

        // Staged before any rows are removed, while the folder and its members are still loaded.
        _trash.Stage("folder", folder.Name, folder, members);

        // A sync delete is queued for each subfolder, task and note; the root folder and the files
        // are not queued here.
        foreach (var f in subFolders)
            _trash.QueueSyncDelete("folder", f);
        foreach (var t in tasks)
            _trash.QueueSyncDelete("task", t);
        foreach (var n in notes)
            _trash.QueueSyncDelete("note", n);

        // All trashed files share one local timestamp.
        var now = DateTime.Now;
        foreach (var f in filesToTrash)
            f.DeletedAt = now;

        _db.FolderFiles.RemoveRange(filesToPurge);
        _db.Tasks.RemoveRange(tasks);
        _db.StickyNotes.RemoveRange(notes);
        // Reversing the breadth-first order puts the deepest levels first, so children are listed
        // ahead of their parents, and the root is removed last.
        _db.Folders.RemoveRange(subFolders.AsEnumerable().Reverse());
        _db.Folders.Remove(folder);
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }
}
