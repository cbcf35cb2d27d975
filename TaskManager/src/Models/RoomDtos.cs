/*
 * Holds the result kinds of a room call and the shapes of the room and shared-project JSON.
 * JsonPropertyName maps the snake_case keys onto these properties.
 */
using System.Text.Json.Serialization;

namespace TaskManager.Models;

public enum RoomCallOutcome { Success, LoginRequired, Removed, NotMember, NotOwner, NetworkError }

public class RoomStatusDto
{
    [JsonPropertyName("is_owner")]
    public bool IsOwner { get; set; }

    [JsonPropertyName("owner_name")]
    public string? OwnerName { get; set; }

    [JsonPropertyName("member_count")]
    public int MemberCount { get; set; }
}

public class RoomMemberDto
{
    [JsonPropertyName("id")]
    public int Id { get; set; }

    [JsonPropertyName("name")]
    public string Name { get; set; } = string.Empty;
}

/// <summary>
/// A shared project as read from a room. Color falls back to "#3B82F6" when no color is set, and a
/// project may have no deadline.
/// </summary>
public class RemoteProjectDto
{
    [JsonPropertyName("remote_id")]
    public string? RemoteId { get; set; }

    [JsonPropertyName("room_code")]
    public string RoomCode { get; set; } = string.Empty;

    [JsonPropertyName("owner_name")]
    public string OwnerName { get; set; } = string.Empty;

    [JsonPropertyName("name")]
    public string Name { get; set; } = string.Empty;

    [JsonPropertyName("description")]
    public string? Description { get; set; }

    [JsonPropertyName("color")]
    public string Color { get; set; } = "#3B82F6";

    [JsonPropertyName("deadline")]
    public DateTime? Deadline { get; set; }

    /// <summary>
    /// The time the project was last changed, as sent in "updated_at".
    /// </summary>
    [JsonPropertyName("updated_at")]
    public DateTime UpdatedAt { get; set; }
}
