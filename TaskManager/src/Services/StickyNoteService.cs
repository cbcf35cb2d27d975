/*
 * Reads and changes the signed-in user's sticky notes. Each change is saved through
 * SaveChangesResilientlyAsync and then followed by a sync request.
 */
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public class StickyNoteService
{
    private readonly AppDbContext _db;
    private readonly UserSession _session;
    private readonly TrashService _trash;
    private readonly DataSyncEngine _sync;

    public StickyNoteService(AppDbContext db, UserSession session, TrashService trash, DataSyncEngine sync)
    {
        _db = db; _session = session; _trash = trash; _sync = sync;
    }

    public async Task<List<StickyNote>> GetAllAsync()
    {
        var userId = _session.RequireUserId();
        // Newest notes come first, with their Project and Folder loaded.
        return await _db.StickyNotes.Where(n => n.UserId == userId).Include(n => n.Project).Include(n => n.Folder).OrderByDescending(n => n.CreatedAt).ToListAsync();
    }

    public async Task<StickyNote> AddAsync(string color, double left, double top, string title = "ملاحظة جديدة", int? folderId = null)
    {
        // A new note starts open and due now, and all three timestamps share the current local
        // time.
        var note = new StickyNote { UserId = _session.RequireUserId(), Title = title, Color = color, Left = left, Top = top, FolderId = folderId, IsOpen = true, DueDate = DateTime.Now, CreatedAt = DateTime.Now, UpdatedAt = DateTime.Now };
        _db.StickyNotes.Add(note);
        // Once the save returns, the note carries its database-generated Id for the caller to use.
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
        return note;
    }

    public async Task UpdateAsync(StickyNote note)
    {
        note.UpdatedAt = DateTime.Now;
        note.SyncDirty = true;   // picked up on the next sync
        // A detached instance is attached alone, with every column modified.
        _db.AttachEdited(note);
        await _db.SaveChangesResilientlyAsync();
        _sync.RequestSync();
    }

    public async Task DeleteAsync(int noteId)
    {
        var userId = _session.RequireUserId();
        // Filtering on the user id as well means an id that belongs to another user is treated
        // like a missing one, and nothing is deleted.
        var note = await _db.StickyNotes.FirstOrDefaultAsync(n => n.Id == noteId && n.UserId == userId);
        if (note is not null)
        {
            // The note goes to the trash service before it is removed and saved.
            _trash.Stage("note", note.Title, note, null);
            _db.StickyNotes.Remove(note);
            await _db.SaveChangesResilientlyAsync();
            _sync.RequestSync();
        }
    }
}
