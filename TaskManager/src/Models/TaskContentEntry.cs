namespace TaskManager.Models;

/// <summary>One message in a task's conversation; RemoteId names it in the room.</summary>
public class TaskContentEntry
{
    public int Id { get; set; }
    public int TaskId { get; set; }
    public string RemoteId { get; set; } = string.Empty;
    public string AuthorName { get; set; } = string.Empty;
    public string ContentXaml { get; set; } = string.Empty;
    public DateTime CreatedAt { get; set; } = DateTime.Now;
}

/// <summary>
/// One entry as the task page shows it, with what the current user may do to it; shaped like
/// <see cref="ChatMessage"/>.
/// </summary>
public class TaskEntryView
{
    public TaskContentEntry Entry { get; }
    public bool IsOwnMessage { get; }
    public string? OwnPicturePath { get; }

    public string ContentXaml => Entry.ContentXaml;

    public bool CanEdit => IsOwnMessage;
    public bool CanDelete => IsOwnMessage;

    public TaskEntryView(TaskContentEntry entry, bool isOwnMessage, string? ownPicturePath)
    {
        Entry = entry;
        IsOwnMessage = isOwnMessage;
        OwnPicturePath = isOwnMessage ? ownPicturePath : null;
    }
}
