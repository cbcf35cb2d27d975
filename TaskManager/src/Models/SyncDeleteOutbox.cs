namespace TaskManager.Models;

/// <summary>A local delete that the next sync pass still has to send to the server.</summary>
public class SyncDeleteOutbox
{
    public int Id { get; set; }
    public int UserId { get; set; }
    public string EntityType { get; set; } = string.Empty;
    public string SyncUid { get; set; } = string.Empty;
    public DateTime CreatedAt { get; set; } = DateTime.Now;
}
