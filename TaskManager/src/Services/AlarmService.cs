using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// All alarms are scoped to the current user.
/// </summary>
public class AlarmService
{
    private readonly AppDbContext _db;
    private readonly UserSession _session;

    public AlarmService(AppDbContext db, UserSession session)
    {
        _db = db;
        _session = session;
    }

    public async Task<List<Alarm>> GetAllAsync()
    {
        int userId = _session.RequireUserId();
        // Earliest Time first.
        return await _db.Alarms
            .Where(a => a.UserId == userId)
            .OrderBy(a => a.Time)
            .ToListAsync();
    }

    public async Task<Alarm> AddAsync(Alarm alarm)
    {
        alarm.UserId = _session.RequireUserId();
        _db.Alarms.Add(alarm);
        await _db.SaveChangesResilientlyAsync();
        return alarm;
    }

    public async Task UpdateAsync(Alarm alarm)
    {
        // Item is tracked already (fetched via GetAllAsync earlier), so no
        // explicit _db.Alarms.Update() needed.
        await _db.SaveChangesResilientlyAsync();
    }

    public async Task DeleteAsync(int alarmId)
    {
        int userId = _session.RequireUserId();
        var existing = await _db.Alarms.FirstOrDefaultAsync(a => a.Id == alarmId && a.UserId == userId);
        if (existing != null)
        {
            _db.Alarms.Remove(existing);
            await _db.SaveChangesResilientlyAsync();
        }
    }

    /// <summary>Enabled, not-yet-fired alarms whose time has arrived.</summary>
    public async Task<List<Alarm>> GetDueAsync(DateTime now)
    {
        // The check is Time <= now, not equality, so an alarm passed between polls or while the
        // app was closed still counts as due on the next check.
        int userId = _session.RequireUserId();
        return await _db.Alarms
            .Where(a => a.UserId == userId && a.IsEnabled && !a.Fired && a.Time <= now)
            .ToListAsync();
    }

    public async Task MarkFiredAsync(int alarmId)
    {
        int userId = _session.RequireUserId();
        var existing = await _db.Alarms.FirstOrDefaultAsync(a => a.Id == alarmId && a.UserId == userId);
        // An unknown id, or another user's alarm, changes nothing.
        if (existing == null) return;
        // For example, a daily alarm at 07:00 today moves to 07:00 tomorrow and Fired stays false;
        // one missed for several days moves past now in one step, so it rings once.
        if (existing.RepeatDaily)
        {
            // Daily alarms re-arm by advancing their own date rather than
            // flipping Fired true — otherwise they'd never match "due" again
            // after this particular day.
            do existing.Time = existing.Time.AddDays(1);
            while (existing.Time <= DateTime.Now);
        }
        else
        {
            existing.Fired = true;
        }
        await _db.SaveChangesResilientlyAsync();
    }

    /// <summary>Re-arms one alarm for <paramref name="minutes"/> from now (the
    /// full-screen alarm window's Snooze button): moves the scheduled time so
    /// it fires once more later on (unlike <see cref="MarkFiredAsync"/>, which
    /// retires a one-time alarm).</summary>
    public async Task SnoozeAsync(int alarmId, int minutes)
    {
        int userId = _session.RequireUserId();
        var existing = await _db.Alarms.FirstOrDefaultAsync(a => a.Id == alarmId && a.UserId == userId);
        if (existing != null)
        {
            // Measured from the current time, not from the old Time. With minutes of 0 or less the
            // alarm is due at the next poll.
            existing.Time = DateTime.Now.AddMinutes(minutes);
            // Clearing Fired lets GetDueAsync pick up a retired one-time alarm again. IsEnabled is
            // left alone, so a disabled alarm stays silent.
            existing.Fired = false;
            await _db.SaveChangesResilientlyAsync();
        }
    }
}
