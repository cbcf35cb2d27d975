namespace TaskManager.Models;

/// <summary>One stretch of work on a task; EndedAt is null while it runs. Times are local.</summary>
public class TimeEntry : ISyncable
{
    public int Id { get; set; }
    public int UserId { get; set; }
    public int TaskId { get; set; }
    public DateTime StartedAt { get; set; } = DateTime.Now;
    public DateTime? EndedAt { get; set; }
    public TimeSpan? Duration => EndedAt - StartedAt;
    public string SyncUid { get; set; } = Guid.NewGuid().ToString();
    public bool SyncDirty { get; set; } = true;
    public bool SyncEverSynced { get; set; }
}
