using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// Per-user project store. Writes mark the row for sync and ask the sync engine to run, as
/// TaskService does.
/// </summary>
public class ProjectService
{
    private readonly AppDbContext _db;
    private readonly UserSession _session;
    private readonly TrashService _trash;
    private readonly DataSyncEngine _sync;

    public ProjectService(AppDbContext db, UserSession session, TrashService trash, DataSyncEngine sync)
    {
        _db = db;
        _session = session;
        _trash = trash;
        _sync = sync;
    }

    public async Task<List<Project>> GetAllAsync()
    {
        var userId = _session.RequireUserId();
        return await _db.Projects
            .Where(p => p.UserId == userId)
            .Include(p => p.Tasks)
            .OrderBy(p => p.Name)
            .ToListAsync();
    }

    public async Task AddAsync(Project project)
    {
        project.UserId = _session.RequireUserId();
        project.SyncDirty = true;
        _db.Projects.Add(project);
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    public async Task UpdateAsync(Project project)
    {
        project.SyncDirty = true;
        _db.AttachEdited(project);
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    /// <summary>Moves the project to the trash; its tasks and notes stay, with no project.</summary>
    public async Task DeleteAsync(int projectId)
    {
        var userId = _session.RequireUserId();
        var project = await _db.Projects.FirstOrDefaultAsync(p => p.Id == projectId && p.UserId == userId);
        if (project == null) return;
        // Unlinked here rather than left to the foreign key, which columns added by a schema patch
        // don't have.
        foreach (var task in await _db.Tasks.Where(t => t.ProjectId == projectId).ToListAsync())
            task.ProjectId = null;
        foreach (var note in await _db.StickyNotes.Where(n => n.ProjectId == projectId).ToListAsync())
            note.ProjectId = null;
        _trash.Stage("project", project.Name, project);
        _db.Projects.Remove(project);
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }
}
