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
            await SyncAllFoldersAsync(db, userId, token);
            await SyncTasksAsync(userId, token, db);
            await SyncNotesAsync(userId, token, db);
            await SyncTimeEntriesAsync(userId, token, db);
            await SyncPausedTimeSessionsAsync(userId, token, db);
            await SyncUserFilesAsync(db, userId, token);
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

    // ------------------------------------------------------------------ utils

    private static async Task<int?> ResolveLocalIdAsync(Microsoft.EntityFrameworkCore.DbSet<Folder> folders,
        int userId, string parentUid, Dictionary<string, int> uidToId)
    {
        if (uidToId.TryGetValue(parentUid, out var id)) return id;
        return await folders.Where(f => f.UserId == userId && f.SyncUid == parentUid)
            .Select(f => (int?)f.Id).FirstOrDefaultAsync();
    }
    /// <summary>True when the stored rich content parses and has renderable content. Blank content has
    /// none, and is answered without the parser, which needs WPF's document classes.</summary>
    private static bool HasRenderableRichContent(string? xaml) =>
        !string.IsNullOrWhiteSpace(xaml) && ParsedRichContentRenders(xaml);

    private static bool ParsedRichContentRenders(string xaml)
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
