namespace TaskManager.Models;

/// <summary>A message of the room chat; CreatedAt is UTC.</summary>
public class SharedNote
{
    public string AuthorName { get; set; } = string.Empty;
    public DateTime CreatedAt { get; set; } = DateTime.UtcNow;
    public string? Content { get; set; }
}

public enum MessageDeliveryStatus { Sent, Delivered }
