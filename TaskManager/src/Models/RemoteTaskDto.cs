/*
 * JSON shape of a task shared through a room, mapped to snake_case names. It carries the task's
 * content, completion state, owner, last editor and update time, keyed by RemoteId and RoomCode.
 */
using System.Text.Json.Serialization;

namespace TaskManager.Models;

public class RemoteTaskDto
{
    [JsonPropertyName("description")]
    public string? Description { get; set; }

    [JsonPropertyName("due_date")]
    public DateTime? DueDate { get; set; }

    /// <summary>
    /// Priority and Status arrive as plain integers. Converting them to the app's enums, if that
    /// happens at all, is left to the receiving code.
    /// </summary>
    [JsonPropertyName("priority")]
    public int Priority { get; set; }

    [JsonPropertyName("status")]
    public int Status { get; set; }

    [JsonPropertyName("is_completed")]
    public bool IsCompleted { get; set; }

    [JsonPropertyName("project_name")]
    public string? ProjectName { get; set; }

    [JsonPropertyName("last_edited_by")]
    public string? LastEditedBy { get; set; }

    [JsonPropertyName("last_edited_at")]
    public DateTime? LastEditedAt { get; set; }

    [JsonPropertyName("updated_at")]
    public DateTime UpdatedAt { get; set; }

    [JsonPropertyName("remote_id")]
    public string RemoteId { get; set; } = string.Empty;

    [JsonPropertyName("room_code")]
    public string RoomCode { get; set; } = string.Empty;

    [JsonPropertyName("owner_name")]
    public string OwnerName { get; set; } = string.Empty;

    [JsonPropertyName("title")]
    public string Title { get; set; } = string.Empty;
}
