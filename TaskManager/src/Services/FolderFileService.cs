using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>The files the current user keeps in folders.</summary>
public class FolderFileService
{
    private readonly AppDbContext _db;
    private readonly UserSession _session;

    public FolderFileService(AppDbContext db, UserSession session)
    {
        _db = db;
        _session = session;
    }

    /// <summary>Files in the trash (DeletedAt set) are left out.</summary>
    public async Task<List<FolderFile>> GetAllAsync()
    {
        var userId = _session.RequireUserId();
        return await _db.FolderFiles
            .Where(f => f.UserId == userId && f.DeletedAt == null)
            .OrderBy(f => f.Name)
            .ToListAsync();
    }
}
