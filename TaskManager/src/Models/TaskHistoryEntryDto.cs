/*
 * JSON shape of one line in a task's edit history: who edited, when, and an optional description.
 */
using System.Text.Json.Serialization;

namespace TaskManager.Models;

public class TaskHistoryEntryDto
{
    [JsonPropertyName("edited_at")]
    public DateTime EditedAt { get; set; }

    [JsonPropertyName("action_description")]
    public string? ActionDescription { get; set; }

    [JsonPropertyName("remote_id")]
    public string RemoteId { get; set; } = string.Empty;

    [JsonPropertyName("editor_name")]
    public string EditorName { get; set; } = string.Empty;
}
