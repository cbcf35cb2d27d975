using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public static class ContainerHelper
{
    /// <summary>
    /// The user's first container, where folders without a parent go. A user with none gets the
    /// default "ملفاتي" container, the one the schema patches seed for older libraries.
    /// </summary>
    public static async Task<int?> DefaultContainerIdAsync(AppDbContext db, int userId)
    {
        var id = await db.Folders
            .Where(f => f.UserId == userId && f.IsContainer)
            .OrderBy(f => f.Id)
            .Select(f => (int?)f.Id)
            .FirstOrDefaultAsync();
        if (id != null) return id;
        var container = new Folder
        {
            UserId = userId, Name = "ملفاتي", Color = "#FFC83D", IsContainer = true, IconKind = "Harddisk"
        };
        db.Folders.Add(container);
        await db.SaveChangesResilientlyAsync();
        return container.Id;
    }
}
