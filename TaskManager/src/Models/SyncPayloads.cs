namespace TaskManager.Models;

/// <summary>
/// Real (non-dynamic) payload for a project event.
/// </summary>
public class ProjectSyncDto
{
    /// <summary>
    /// Every field is nullable so a payload can leave any of them unset. Ids are strings here,
    /// unlike the int keys on the local models.
    /// </summary>
    public string? Id { get; set; }
    public string? Name { get; set; }
    public string? Description { get; set; }
    public string? Color { get; set; }
    public DateTime? Deadline { get; set; }
}

/// <summary>
/// Real (non-dynamic) payload for a folder event.
/// </summary>
public class FolderSyncDto
{
    public string? Id { get; set; }
    public string? Name { get; set; }
    public string? ParentId { get; set; }
    public string? Color { get; set; }
    public bool? IsFavorite { get; set; }
    public string? TagColor { get; set; }
    public bool? IsContainer { get; set; }
    public string? IconKind { get; set; }
}

/// <summary>
/// Sub-task entry inside a task event payload.
/// </summary>
public class SubTaskSyncDto
{
    /// <summary>
    /// Unlike the outer DTOs, sub-task fields are non-nullable. A missing Title arrives as empty,
    /// never null.
    /// </summary>
    public int Id { get; set; }
    public string Title { get; set; } = string.Empty;
    public bool IsCompleted { get; set; }
}

/// <summary>
/// Real (non-dynamic) payload for a task event.
/// </summary>
public class TaskSyncDto
{
    public string? Id { get; set; }
    public DateTime? UpdatedAt { get; set; }
    public string? Title { get; set; }
    public string? Description { get; set; }
    public DateTime? DueDate { get; set; }
    /// <summary>
    /// Priority, Status and Recurrence travel as plain integers, so their numeric values must stay
    /// stable between both ends.
    /// </summary>
    public int? Priority { get; set; }
    public int? Status { get; set; }
    public bool? IsCompleted { get; set; }
    public string? ProjectId { get; set; }
    public string? FolderId { get; set; }
    public DateTime? ReminderAt { get; set; }
    public string? ReminderSound { get; set; }
    public int? Recurrence { get; set; }
    public string? RichContentXaml { get; set; }
    public string? ContentSummary { get; set; }
    public bool? UseChatContentForSummary { get; set; }
    /// <summary>
    /// Null and an empty list are distinct states; an empty list states there are no sub-tasks.
    /// </summary>
    public List<SubTaskSyncDto>? SubTasks { get; set; }
    public int? SortOrder { get; set; }
    public string? LinkUrl { get; set; }
    public string? LinkLabel { get; set; }
    public string? LinkColor { get; set; }
}

/// <summary>
/// Real (non-dynamic) payload for a sticky note event.
/// </summary>
public class StickyNoteSyncDto
{
    public string? Id { get; set; }
    public string? Title { get; set; }
    public string? Content { get; set; }
    public string? Color { get; set; }
    public string? FolderId { get; set; }
    public string? ProjectId { get; set; }
    public DateTime? DueDate { get; set; }
    public int? SortOrder { get; set; }

    // Optional floating-note snapshot.
    public double? PosX { get; set; }
    public double? PosY { get; set; }
    public double? Width { get; set; }
    public double? Height { get; set; }
    public string? ContentRichXaml { get; set; }
    public string? LinkUrl { get; set; }
    public string? LinkLabel { get; set; }
    public string? LinkColor { get; set; }
}

/// <summary>
/// Real (non-dynamic) payload for a time-entry event.
/// </summary>
public class TimeEntrySyncDto
{
    public string? Id { get; set; }
    public string? TaskId { get; set; }
    public DateTime? StartedAt { get; set; }
    /// <summary>
    /// EndedAt can be null independently of StartedAt.
    /// </summary>
    public DateTime? EndedAt { get; set; }
}

/// <summary>
/// Real (non-dynamic) payload for a paused-timer-session event.
/// </summary>
public class PausedTimeSessionSyncDto
{
    public string? Id { get; set; }
    public string? TaskId { get; set; }
    /// <summary>
    /// Time already run before the pause, in seconds; fractional values are allowed.
    /// </summary>
    public double? AccumulatedSeconds { get; set; }
    public DateTime? PausedAt { get; set; }
}

/// <summary>
/// Real (non-dynamic) payload for a file metadata event.
/// </summary>
public class FolderFileSyncDto
{
    public string? Id { get; set; }
    public string? FolderId { get; set; }
    public string? Name { get; set; }
    public string? Extension { get; set; }
    /// <summary>
    /// long holds file sizes beyond the int range of about 2 GB.
    /// </summary>
    public long? Size { get; set; }
    public bool? IsFavorite { get; set; }
    public string? TagColor { get; set; }
    public bool? ContentUploaded { get; set; }
}
