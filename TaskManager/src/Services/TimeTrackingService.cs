using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// Work time on tasks: each start opens a TimeEntry and each stop closes it; a pause keeps the
/// seconds run so far in one PausedTimeSession per task until work resumes or stops.
/// </summary>
public class TimeTrackingService
{
    private readonly AppDbContext _db;
    private readonly UserSession _session;

    public TimeTrackingService(AppDbContext db, UserSession session)
    {
        _db = db;
        _session = session;
    }

    public async Task<List<TimeEntry>> GetForTaskAsync(int taskId)
    {
        var userId = _session.RequireUserId();
        return await _db.TimeEntries
            .Where(e => e.UserId == userId && e.TaskId == taskId)
            .OrderBy(e => e.StartedAt)
            .ToListAsync();
    }

    public async Task<PausedTimeSession?> GetPausedSessionAsync(int taskId)
    {
        var userId = _session.RequireUserId();
        return await _db.PausedTimeSessions.FirstOrDefaultAsync(p => p.UserId == userId && p.TaskId == taskId);
    }

    public async Task<TimeEntry> StartAsync(int taskId)
    {
        var entry = new TimeEntry { UserId = _session.RequireUserId(), TaskId = taskId, StartedAt = DateTime.Now };
        _db.TimeEntries.Add(entry);
        await _db.SaveChangesResilientlyAsync();
        return entry;
    }

    /// <summary>Closes a running entry; an unknown or already closed one is left as it is.</summary>
    public async Task StopAsync(int timeEntryId)
    {
        var userId = _session.RequireUserId();
        var entry = await _db.TimeEntries.FirstOrDefaultAsync(e => e.Id == timeEntryId && e.UserId == userId);
        if (entry == null || entry.EndedAt != null) return;
        entry.EndedAt = DateTime.Now;
        await _db.SaveChangesResilientlyAsync();
    }

    public async Task SavePausedSessionAsync(int taskId, double accumulatedSeconds)
    {
        var session = await GetPausedSessionAsync(taskId);
        if (session == null)
        {
            session = new PausedTimeSession { UserId = _session.RequireUserId(), TaskId = taskId };
            _db.PausedTimeSessions.Add(session);
        }
        session.AccumulatedSeconds = accumulatedSeconds;
        session.PausedAt = DateTime.Now;
        await _db.SaveChangesResilientlyAsync();
    }

    /// <summary>Drops the task's paused session and queues its delete for the server.</summary>
    public async Task ClearPausedSessionAsync(int taskId)
    {
        var session = await GetPausedSessionAsync(taskId);
        if (session == null) return;
        _db.PausedTimeSessions.Remove(session);
        _db.SyncDeleteOutbox.Add(new SyncDeleteOutbox
        {
            UserId = session.UserId, EntityType = "paused_session", SyncUid = session.SyncUid, CreatedAt = DateTime.Now
        });
        await _db.SaveChangesResilientlyAsync();
    }

    /// <summary>h:mm:ss, with hours past 24 counted on, e.g. 26:05:09.</summary>
    public static string FormatDuration(TimeSpan duration) =>
        $"{(int)duration.TotalHours}:{duration.Minutes:00}:{duration.Seconds:00}";
}
