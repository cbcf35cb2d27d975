using System.Text.Json;
using System.Text.Json.Serialization.Metadata;
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// سلة المحذوفات المختوم بمعرّف المستخدم: الحذف يكتب قيد البيانات مع ملفه الكامل
/// (JSON)، والاستعادة تقرأه وتعيده إلى الجدول الأصلي. العناصر المحذوفة تحتفظ
/// بمعرّف المستخدم صراحةً. بعد 30 يومًا تُحذف نهائيًا.
/// </summary>
public class TrashService
{
    public const int RetentionDays = 30;

    /// <summary>أُعيد عنصر من المهملات إلى مكانه الأصلي.</summary>
    public static event Action<string>? Restored;

    private static DateTime _lastPurge = DateTime.MinValue;
    private static int _lastPurgeUserId;
    private readonly AppDbContext _db;
    private readonly UserSession _session;

    /// <summary>أنواع السلة لحظة الاستعادة.</summary>
    private static readonly Dictionary<string, Type> Types = new()
    {
        ["task"] = typeof(TaskItem),
        ["subtask"] = typeof(SubTask),
        ["note"] = typeof(StickyNote),
        ["folder"] = typeof(Folder),
        ["project"] = typeof(Project),
        ["appointment"] = typeof(Appointment),
        ["conversation"] = typeof(AiConversation)
    };

    public TrashService(AppDbContext db, UserSession session)
    {
        _db = db;
        _session = session;
    }

    /// <summary>
    /// خيارات JSON تُسقط خواص التنقّل من كيانات الموديل، عدا SubTasks في المهمة.
    /// </summary>
    private System.Text.Json.JsonSerializerOptions Options()
    {
        var resolver = new DefaultJsonTypeInfoResolver();
        resolver.Modifiers.Add(info =>
        {
            var entityType = _db.Model.FindEntityType(info.Type); // null لنوع لا موديل له
            if (entityType == null) return;
            // Dropping navigations keeps each snapshot to the row's own columns. Restoring then
            // adds one row instead of a graph of related rows. The exception is a task, which
            // carries its SubTasks back with it.
            var navigations = entityType.GetNavigations().Select(n => n.Name).ToHashSet();
            // المهام الفرعية تعود مع المهمة عبر SubTasks
            if (info.Type == typeof(TaskItem)) navigations.Remove(nameof(TaskItem.SubTasks));
            foreach (var prop in info.Properties.Where(p => navigations.Contains(p.Name)).ToList())
                info.Properties.Remove(prop);
        });
        return new System.Text.Json.JsonSerializerOptions
        {
            TypeInfoResolver = resolver,
            ReferenceHandler = System.Text.Json.Serialization.ReferenceHandler.IgnoreCycles,
            WriteIndented = false
        };
    }

    /// <summary>يُدرج قيد السلة في السياق الحالي — يُحفظ مع العملية التي ألغته.</summary>
    public void Stage(string kind, string title, object entity, FolderMembers? members = null)
    {
        var options = Options();
        // RestoreAsync reads the Entity and Members properties only when the kind is folder. So a
        // folder must be staged with members, and every other kind without them, or restore fails.
        string payload = members == null
            ? JsonSerializer.Serialize(entity, entity.GetType(), options)
            : JsonSerializer.Serialize(new { Entity = entity, Members = members }, options);
        _db.TrashEntries.Add(new TrashEntry
        {
            UserId = _session.RequireUserId(),
            Kind = kind,
            Title = string.IsNullOrWhiteSpace(title) ? TrashKinds.Label(kind) : title,
            Payload = payload,
            DeletedAt = DateTime.Now
        });
        // Like the entry, the outbox row is only added here. The caller's save commits both
        // together with the deletion.
        QueueSyncDelete(kind, entity);
    }

    /// <summary>
    /// يسجّل حذف عنصر مزامن في قائمة انتظار الإزالة السحابية — يُحفظ مع عملية
    /// الحذف في معاملة واحدة. المهام الفرعية تُزال مع أمها.
    /// </summary>
    public void QueueSyncDelete(string kind, object entity)
    {
        if (kind == "subtask") return;
        // An entity with a null or empty SyncUid queues nothing.
        if (entity is ISyncable s && s.SyncUid is { Length: > 0 } uid)
            _db.SyncDeleteOutbox.Add(new SyncDeleteOutbox
            {
                UserId = _session.RequireUserId(),
                EntityType = kind,
                SyncUid = uid,
                CreatedAt = DateTime.Now
            });
    }

    public async Task<List<TrashEntry>> GetAllAsync()
    {
        int userId = _session.RequireUserId();
        // The purge runs at most once an hour for the same user, and _lastPurge is shared by every
        // instance. It is set before the await so a second call in the same hour does not purge
        // again. For example, of calls at minute 0 and minute 40, only the first purges; another
        // user's call purges that user's entries.
        if (DateTime.Now - _lastPurge > TimeSpan.FromHours(1) || _lastPurgeUserId != userId)
        {
            _lastPurge = DateTime.Now;
            _lastPurgeUserId = userId;
            await PurgeExpiredAsync();
        }
        return (await _db.TrashEntries
            .Where(e => e.UserId == userId).ToListAsync())
            .OrderByDescending(e => e.DeletedAt).ToList();
    }

    public async Task<List<int>> LatestIdsAsync(string kind, int count)
    {
        int userId = _session.RequireUserId();
        // A higher Id means the entry was staged later, so this returns the newest count entries
        // of the kind. A count of 0 gives an empty list.
        return await _db.TrashEntries.Where(e => e.UserId == userId && e.Kind == kind)
            .OrderByDescending(e => e.Id).Take(count).Select(e => e.Id).ToListAsync();
    }

    public async Task<int> CountAsync()
        => await _db.TrashEntries.CountAsync(e => e.UserId == _session.CurrentUser.Id);

    /// <summary>يحذف نهائيًا العناصر الأقدم من 30 يومًا — القائمة صغيرة فالتصفية محليًا.</summary>
    private async Task PurgeExpiredAsync()
    {
        int userId = _session.RequireUserId();
        var cutoff = DateTime.Now.AddDays(-RetentionDays);
        var expired = (await _db.TrashEntries
            .Where(e => e.UserId == userId).ToListAsync())
            .Where(e => e.DeletedAt < cutoff).ToList();
        if (expired.Count == 0) return;
        _db.TrashEntries.RemoveRange(expired);
        await _db.SaveChangesResilientlyAsync();
    }

    /// <summary>حذف نهائي لعنصر واحد من السلة.</summary>
    public async Task DeleteForeverAsync(int entryId)
    {
        var entry = await _db.TrashEntries.FirstOrDefaultAsync(e => e.Id == entryId && e.UserId == _session.CurrentUser.Id);
        if (entry == null) return;
        _db.TrashEntries.Remove(entry);
        await _db.SaveChangesResilientlyAsync();
    }

    /// <summary>
    /// إفراغ السلة كلها بأمر حذف واحد، ثم فكّ تتبّع المدخلات المحمّلة في السياق.
    /// </summary>
    public async Task EmptyAsync()
    {
        int userId = _session.RequireUserId();
        // ExecuteDeleteAsync runs at once, outside the change tracker. Tracked entries would still
        // look Unchanged, so they are detached to keep a later save from acting on rows that are
        // gone.
        await _db.TrashEntries.Where(e => e.UserId == userId).ExecuteDeleteAsync();
        foreach (var tracked in _db.ChangeTracker.Entries<TrashEntry>().ToList())
            tracked.State = EntityState.Detached;
    }

    /// <summary>حذف نهائي لجملة معرّفات على دفعات.</summary>
    public async Task DeleteForeverAsync(IReadOnlyList<int> entryIds)
    {
        int userId = _session.RequireUserId();
        // Chunks of 500 keep the Contains list, and so each query's parameter count, bounded. An
        // empty list sends no statement.
        foreach (int[] chunk in entryIds.Chunk(500))
        {
            var ids = chunk.ToList();
            await _db.TrashEntries.Where(e => e.UserId == userId && ids.Contains(e.Id)).ExecuteDeleteAsync();
        }
        // Only the entries that were deleted are detached. Other tracked entries are left as they
        // are.
        var gone = entryIds.ToHashSet();
        foreach (var tracked in _db.ChangeTracker.Entries<TrashEntry>().Where(e => gone.Contains(e.Entity.Id)).ToList())
            tracked.State = EntityState.Detached;
    }

    /// <summary>
    /// يعيد العنصر إلى مكانه الأصلي. يُرجع رسالة خطأ عند الفشل.
    /// </summary>
    public async Task<string?> RestoreAsync(int entryId)
    {
        int userId = _session.RequireUserId();
        var entry = await _db.TrashEntries.FirstOrDefaultAsync(e => e.Id == entryId && e.UserId == userId);
        if (entry == null) return "العنصر غير موجود في السلة.";
        if (!Types.TryGetValue(entry.Kind, out var type)) return "نوع غير معروف.";

        try
        {
            var options = Options();
            FolderMembers? members = null;
            object? entity;
            if (entry.Kind == "folder")
            {
                using var doc = JsonDocument.Parse(entry.Payload);
                // A missing property makes GetProperty throw, and the catch below turns that into
                // an error message.
                entity = JsonSerializer.Deserialize(doc.RootElement.GetProperty("Entity"), type, options);
                members = JsonSerializer.Deserialize<FolderMembers>(doc.RootElement.GetProperty("Members"), options);
            }
            else
                entity = JsonSerializer.Deserialize(entry.Payload, type, options);
            if (entity == null) return "تعذّر قراءة العنصر المحذوف.";

            // مرجع اختياري لصف غير موجود يُسقط إلى فارغ (المهمة تعود بلا مشروع).
            // المهمة الفرعية بلا أم لا تُستعاد — يظهر خطأ واضح.
            await DropMissingReferencesAsync(entity);

            // العنصر المستعاد يُعاد رفعه وتُلغى إزالته السحابية المعلّقة.
            if (entity is ISyncable resynced)
                await ReviveSyncStateAsync(entry.Kind, resynced);
            // A sub-task travels inside its parent task, so the parent is sent again.
            else if (entity is SubTask sub && await _db.Tasks.FindAsync(sub.TaskItemId) is { } parent)
                _db.MarkSyncDirty(parent);

            // The entity is added only after its references are corrected and its pending sync
            // removals are queued. That way all of these are committed by the same save as the
            // entry removal.
            _db.Add(entity);
            _db.TrashEntries.Remove(entry);
            await _db.SaveChangesResilientlyAsync();

            // This runs after the save so the folder row exists before its children and files
            // point at it.
            if (entity is Folder folder && members != null) await RefillFolderAsync(folder, members);
        }
        catch (Exception ex)
        {
            // فكّ كل ما أُضيف حتى لا يُحفظ مع الحفظ التالي.
            // The trash entry and outbox rows marked removed are let go too, so a later save keeps them.
            foreach (var tracked in _db.ChangeTracker.Entries().Where(e => e.State is EntityState.Added or EntityState.Deleted).ToList())
                tracked.State = EntityState.Detached;
            return "تعذّرت الاستعادة: " + (ex.InnerException?.Message ?? ex.Message);
        }
        // This is raised only after every save has succeeded.
        Restored?.Invoke(entry.Kind);
        return null;
    }

    /// <summary>
    /// يعلّم صفًا مستعادًا للرفع ويلغي إزالته المعلّقة بالسحابة — معاملةُ
    /// الاستعادة تحفظ هي.
    /// </summary>
    private async Task ReviveSyncStateAsync(string kind, ISyncable syncable)
    {
        // Setting this marks the row to be uploaded again.
        syncable.SyncDirty = true;
        if (syncable.SyncUid is { Length: > 0 } uid)
        {
            int userId = _session.RequireUserId();
            // A row matches only with the same user, kind and SyncUid that QueueSyncDelete wrote.
            var pending = await _db.SyncDeleteOutbox
                .Where(o => o.UserId == userId && o.EntityType == kind && o.SyncUid == uid).ToListAsync();
            _db.SyncDeleteOutbox.RemoveRange(pending);
        }
    }

    /// <summary>يفكّ مرجعًا اختياريًا لصف غير موجود قبل الاستعادة.</summary>
    private async Task DropMissingReferencesAsync(object entity)
    {
        if (entity is TaskItem task)
        {
            // A reference becomes null when the project or folder no longer exists.
            task.ProjectId = await ProjectIfExistsAsync(task.ProjectId);
            task.FolderId = await FolderIfExistsAsync(task.FolderId);
        }
        else if (entity is StickyNote note)
        {
            note.ProjectId = await ProjectIfExistsAsync(note.ProjectId);
            note.FolderId = await FolderIfExistsAsync(note.FolderId);
        }
        else if (entity is Folder folder)
        {
            folder.ParentId = await FolderIfExistsAsync(folder.ParentId);
            // مجلد بلا أب وليس حاوية يُنقل إلى الحاوية الافتراضية.
            if (folder.ParentId == null && !folder.IsContainer)
            {
                // Container folders are left without a parent. Only other folders get the default
                // container.
                folder.ParentId = await ContainerHelper.DefaultContainerIdAsync(_db, _session.RequireUserId());
            }
        }
        else if (entity is SubTask sub)
        {
            // إن كانت أمُّ المهمة الفرعية محذوفة فلا تُستعاد.
            bool parentExists = await _db.Tasks.AnyAsync(t => t.Id == sub.TaskItemId);
            if (!parentExists)
                throw new InvalidOperationException("المهمة الأم لهذه المهمة الفرعية محذوفة؛ استعد المهمة أولًا.");
        }
    }

    private async Task<int?> ProjectIfExistsAsync(int? id)
        => id is int v && await _db.Projects.AnyAsync(x => x.Id == v) ? v : null;

    private async Task<int?> FolderIfExistsAsync(int? id)
        => id is int v && await _db.Folders.AnyAsync(x => x.Id == v) ? v : null;

    /// <summary>
    /// يعيد إلى المجلد المستعاد ما كان فيه: المجلدات الفرعية والمهام والملاحظات
    /// المحفوظة في قيده، والملفات إلى مجلدها الأصلي إن وُجد.
    /// </summary>
    private async Task RefillFolderAsync(Folder folder, FolderMembers members)
    {
        int userId = _session.RequireUserId();
        foreach (var sub in members.SubFolders)
        {
            // Rows that already exist are skipped, so items still present are not inserted twice.
            if (!await _db.Folders.AnyAsync(f => f.Id == sub.Id))
            {
                await ReviveSyncStateAsync("folder", sub);
                _db.Folders.Add(sub);
            }
        }
        // Subfolders are saved before tasks and notes are added, because
        // DropMissingReferencesAsync checks FolderId against the database. Without this save, a
        // task in a restored subfolder would lose its FolderId and become null.
        if (members.SubFolders.Count > 0) await _db.SaveChangesResilientlyAsync();

        foreach (var task in members.TaskItems)
        {
            if (!await _db.Tasks.AnyAsync(t => t.Id == task.Id))
            {
                await DropMissingReferencesAsync(task);
                await ReviveSyncStateAsync("task", task);
                _db.Tasks.Add(task);
            }
        }
        foreach (var note in members.NoteItems)
        {
            if (!await _db.StickyNotes.AnyAsync(n => n.Id == note.Id))
            {
                await DropMissingReferencesAsync(note);
                await ReviveSyncStateAsync("note", note);
                _db.StickyNotes.Add(note);
            }
        }
        // الملفات تعود إلى مجلدها الأصلي، أو إلى المجلد المستعاد إن لم يعد موجودًا.
        if (members.FileFolders.Count > 0)
        {
            var fileIds = members.FileFolders.Keys.ToList();
            var filesHere = await _db.FolderFiles.Where(f => f.UserId == userId && fileIds.Contains(f.Id)).ToListAsync();
            foreach (var file in filesHere)
            {
                int home = members.FileFolders[file.Id];
                // If file 12's home folder 12 still exists, the file goes back to 12. Otherwise it
                // goes into the restored folder.
                file.FolderId = await _db.Folders.AnyAsync(f => f.Id == home) ? home : folder.Id;
                // Clearing DeletedAt brings the file back out of the deleted state.
                file.DeletedAt = null;
            }
        }
        if (members.SubFolders.Count == 0 && members.FileFolders.Count == 0)
        {
            // قيد بصيغة المعرّفات فقط: المحتوى الموجود يُعاد ربطه بالمجلد.
            foreach (var childFolder in await _db.Folders.Where(f => f.UserId == userId && members.Folders.Contains(f.Id)).ToListAsync())
                childFolder.ParentId = folder.Id;
            foreach (var file in await _db.FolderFiles.Where(f => f.UserId == userId && members.Files.Contains(f.Id)).ToListAsync())
                file.FolderId = folder.Id;
            foreach (var taskRow in await _db.Tasks.Where(x => x.UserId == userId && members.Tasks.Contains(x.Id)).ToListAsync())
                taskRow.FolderId = folder.Id;
            foreach (var note in await _db.StickyNotes.Where(n => n.UserId == userId && members.Notes.Contains(n.Id)).ToListAsync())
                note.FolderId = folder.Id;
        }
        // Tasks, notes and file changes are committed together in this one save.
        await _db.SaveChangesResilientlyAsync();
    }
}
