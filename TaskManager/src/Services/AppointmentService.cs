using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// All appointments are scoped to the current user. Times are local, like Appointment.StartAt.
/// </summary>
public class AppointmentService
{
    private readonly AppDbContext _db;
    private readonly UserSession _session;
    private readonly TrashService _trash;

    public AppointmentService(AppDbContext db, UserSession session, TrashService trash)
    {
        _db = db;
        _session = session;
        _trash = trash;
    }

    public async Task<List<Appointment>> GetAllAsync()
    {
        var userId = _session.RequireUserId();
        return await _db.Appointments
            .Where(a => a.UserId == userId)
            .OrderBy(a => a.StartAt)
            .ToListAsync();
    }

    public async Task AddAsync(Appointment appointment)
    {
        appointment.UserId = _session.RequireUserId();
        _db.Appointments.Add(appointment);
        await _db.SaveChangesResilientlyAsync();
    }

    /// <summary>A changed time or reminder arms the reminder again.</summary>
    public async Task UpdateAsync(Appointment appointment)
    {
        var entry = _db.Entry(appointment);
        if (entry.State == EntityState.Detached) _db.Appointments.Update(appointment);
        if (entry.Property(a => a.StartAt).IsModified || entry.Property(a => a.ReminderMinutesBefore).IsModified)
        {
            appointment.ReminderFired = false;
            appointment.SnoozedUntil = null;
        }
        await _db.SaveChangesResilientlyAsync();
    }

    public async Task DeleteAsync(int appointmentId)
    {
        var userId = _session.RequireUserId();
        var existing = await _db.Appointments.FirstOrDefaultAsync(a => a.Id == appointmentId && a.UserId == userId);
        if (existing == null) return;
        _trash.Stage("appointment", existing.Title, existing);
        _db.Appointments.Remove(existing);
        await _db.SaveChangesResilientlyAsync();
    }

    /// <summary>
    /// Appointments with a reminder not yet fired whose reminder time (the start less the minutes
    /// before, or the snooze time) has arrived.
    /// </summary>
    public async Task<List<Appointment>> GetDueAsync(DateTime now)
    {
        var userId = _session.RequireUserId();
        var armed = await _db.Appointments
            .Where(a => a.UserId == userId && !a.ReminderFired && a.ReminderMinutesBefore != null)
            .ToListAsync();
        return armed
            .Where(a => (a.SnoozedUntil ?? a.StartAt.AddMinutes(-a.ReminderMinutesBefore!.Value)) <= now)
            .ToList();
    }

    public async Task MarkReminderFiredAsync(int appointmentId)
    {
        var userId = _session.RequireUserId();
        var existing = await _db.Appointments.FirstOrDefaultAsync(a => a.Id == appointmentId && a.UserId == userId);
        if (existing == null) return;
        existing.ReminderFired = true;
        existing.SnoozedUntil = null;
        await _db.SaveChangesResilientlyAsync();
    }
}
