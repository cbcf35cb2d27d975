/*
 * JSON shape of one entry posted on a shared task, linked to the task by RemoteTaskId and to its
 * room by RoomCode.
 */
using System.Text.Json.Serialization;

namespace TaskManager.Models;

public class TaskEntryDto
{
    [JsonPropertyName("created_at")]
    public DateTime CreatedAt { get; set; }

    [JsonPropertyName("remote_id")]
    public string RemoteId { get; set; } = string.Empty;

    [JsonPropertyName("remote_task_id")]
    public string RemoteTaskId { get; set; } = string.Empty;

    [JsonPropertyName("room_code")]
    public string RoomCode { get; set; } = string.Empty;

    [JsonPropertyName("author_name")]
    public string AuthorName { get; set; } = string.Empty;

    /// <summary>
    /// The body arrives as a XAML string under "content_xaml".
    /// </summary>
    [JsonPropertyName("content_xaml")]
    public string ContentXaml { get; set; } = string.Empty;
}
