/*
 * Synced record of a task timer on pause. It holds the seconds counted so far and the moment of
 * pausing.
 */
namespace TaskManager.Models;

public class PausedTimeSession : ISyncable
{
    public int Id { get; set; }
    public int UserId { get; set; }
    public int TaskId { get; set; }
    public double AccumulatedSeconds { get; set; }
    public bool SyncEverSynced { get; set; }
    public DateTime PausedAt { get; set; } = DateTime.Now;
    public string SyncUid { get; set; } = Guid.NewGuid().ToString();
    public bool SyncDirty { get; set; } = true;
}
