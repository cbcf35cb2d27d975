using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// Persists the assistant's conversations so they survive across sessions,
/// scoped to the current user — mirrors
/// <see cref="AppointmentService"/>/<see cref="AlarmService"/>'s pattern.
/// </summary>
public class AiConversationService
{
    private readonly AppDbContext _db;
    private readonly UserSession _session;
    private readonly TrashService _trash;

    public AiConversationService(AppDbContext db, UserSession session, TrashService trash)
    {
        _db = db;
        _session = session;
        _trash = trash;
    }

    public async Task<List<AiConversation>> GetAllAsync()
    {
        // Newest activity first. SaveAsync and RenameAsync both bump UpdatedAt, which moves a
        // conversation to the top.
        int userId = _session.RequireUserId();
        return await _db.AiConversations
            .Where(c => c.UserId == userId)
            .OrderByDescending(c => c.UpdatedAt)
            .ToListAsync();
    }

    /// <summary>Saves a new (empty) conversation and returns it with its
    /// generated id, so the caller can immediately use it as the selected one.</summary>
    public async Task<AiConversation> CreateAsync()
    {
        var conversation = new AiConversation { UserId = _session.RequireUserId() };
        _db.AiConversations.Add(conversation);
        await _db.SaveChangesResilientlyAsync();
        // The generated Id is filled in by the save, so it is only valid after this await.
        return conversation;
    }

    /// <summary>Persists an existing conversation's latest messages and
    /// updates its last-activity timestamp.</summary>
    public async Task SaveAsync(AiConversation conversation)
    {
        conversation.UpdatedAt = DateTime.Now;
        // Update attaches the entity if it isn't tracked and marks every column modified, so the
        // whole conversation is written back.
        _db.AiConversations.Update(conversation);
        await _db.SaveChangesResilientlyAsync();
    }

    /// <summary>Renames one saved conversation in place, without touching its
    /// messages.</summary>
    public async Task RenameAsync(int conversationId, string title)
    {
        int userId = _session.RequireUserId();
        var existing = await _db.AiConversations
            .FirstOrDefaultAsync(c => c.Id == conversationId && c.UserId == userId);
        if (existing == null) return;

        existing.Title = title;
        existing.UpdatedAt = DateTime.Now;
        await _db.SaveChangesResilientlyAsync();
    }

    public async Task DeleteAsync(int conversationId)
    {
        int userId = _session.RequireUserId();
        var existing = await _db.AiConversations
            .FirstOrDefaultAsync(c => c.Id == conversationId && c.UserId == userId);
        if (existing != null)
        {
            // Staged while the entity is still tracked and populated, before Remove and the save.
            _trash.Stage("conversation", existing.Title, existing, null);
            _db.AiConversations.Remove(existing);
            await _db.SaveChangesResilientlyAsync();
        }
    }
}
