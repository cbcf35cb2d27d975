/*
 * JSON receipt recording a reader's status for a note. Properties map to snake_case names.
 */
using System.Text.Json.Serialization;

namespace TaskManager.Models;

public class NoteReceipt
{
    [JsonPropertyName("updated_at")]
    public DateTime UpdatedAt { get; set; }

    [JsonPropertyName("note_id")]
    public string NoteId { get; set; } = string.Empty;

    [JsonPropertyName("reader_name")]
    public string ReaderName { get; set; } = string.Empty;

    /// <summary>
    /// Defaults to "delivered" when the JSON does not set a status.
    /// </summary>
    [JsonPropertyName("status")]
    public string Status { get; set; } = "delivered";
}
