using System.Text.Json.Serialization;

namespace TaskManager.Models;

/// <summary>A message of the room chat; CreatedAt is UTC.</summary>
public class SharedNote
{
    [JsonPropertyName("id")]
    public string Id { get; set; } = Guid.NewGuid().ToString();

    [JsonPropertyName("room_code")]
    public string RoomCode { get; set; } = string.Empty;

    [JsonPropertyName("author_name")]
    public string AuthorName { get; set; } = string.Empty;

    [JsonPropertyName("created_at")]
    public DateTime CreatedAt { get; set; } = DateTime.UtcNow;

    /// <summary>Set by the server when the content changes; null until then.</summary>
    [JsonPropertyName("updated_at")]
    public DateTime? UpdatedAt { get; set; }

    [JsonPropertyName("content")]
    public string? Content { get; set; }
}

/// <summary>How far an own message got: <see cref="NoteReceipt.Status"/> "delivered" or "read" of any reader.</summary>
public enum MessageDeliveryStatus { Sent, Delivered, Read }
