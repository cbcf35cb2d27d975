/*
 * A task model whose underscore fields become change-notifying properties through CommunityToolkit
 * source generation, so UI bindings refresh when values change. Computed properties such as
 * ContentPreviewText and HasLongContentPreview are derived from other fields, and
 * NotifyPropertyChangedFor attributes re-raise them whenever one of their inputs changes.
 * JsonIgnore keeps most derived values and the Project and Folder navigation objects out of JSON.
 * Two partial change hooks keep IsCompleted and Status consistent in both directions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Serialization;
using CommunityToolkit.Mvvm.ComponentModel;
using TaskManager.Services;

namespace TaskManager.Models;

public partial class TaskItem : ObservableObject, ISyncable
{
    public int      Id   { get; set; }
    /// <summary>
    /// Each new instance gets a fresh GUID string at construction.
    /// </summary>
    public string   SyncUid { get; set; } = Guid.NewGuid().ToString();
    public int      UserId { get; set; }
    /// <summary>
    /// Defaults to true, so a newly constructed task starts out marked dirty.
    /// </summary>
    public bool     SyncDirty { get; set; } = true;
    public bool     SyncEverSynced { get; set; }

    [ObservableProperty]                                                         private string _title = string.Empty;
    /// <summary>
    /// Description, RichContentXaml, ContentSummary and UseChatContentForSummary each notify both
    /// preview properties, because both getters read all four of them.
    /// </summary>
    [ObservableProperty,
     NotifyPropertyChangedFor(nameof(ContentPreviewText)),
     NotifyPropertyChangedFor(nameof(HasLongContentPreview))]                     private string? _description;
    [ObservableProperty,
     NotifyPropertyChangedFor(nameof(ContentPreviewText)),
     NotifyPropertyChangedFor(nameof(HasLongContentPreview))]                     private string? _richContentXaml;
    [ObservableProperty,
     NotifyPropertyChangedFor(nameof(ContentPreviewText)),
     NotifyPropertyChangedFor(nameof(HasLongContentPreview))]                     private string? _contentSummary;
    [ObservableProperty,
     NotifyPropertyChangedFor(nameof(ContentPreviewText)),
     NotifyPropertyChangedFor(nameof(HasLongContentPreview))]                     private bool _useChatContentForSummary;
    [ObservableProperty]                                                         private DateTime? _dueDate;
    [ObservableProperty]                                                         private TaskPriority _priority = TaskPriority.Medium;
    [ObservableProperty]                                                         private bool _isCompleted;
    [ObservableProperty]                                                         private TaskState _status = TaskState.NotStarted;
    [ObservableProperty]                                                         private string? _tags;

    // Recurrence
    [ObservableProperty]                                                         private RecurrenceType _recurrence = RecurrenceType.None;

    // Reminder
    [ObservableProperty]                                                         private DateTime? _reminderAt;
    [ObservableProperty]                                                         private bool _reminderFired;
    [ObservableProperty]                                                         private ReminderSoundType _reminderSound = ReminderSoundType.Default;

    // Shared tasks
    [ObservableProperty]                                                         private string? _remoteId;
    [ObservableProperty]                                                         private string? _ownerName;

    // Collaborative edit tracking
    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(HasSharedEditStamp))]                       private string? _lastEditedBy;
    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(HasSharedEditStamp))]                       private DateTime? _lastEditedAt;

    [JsonIgnore]
    public string ContentPreviewText
    {
        get
        {
            // The preview is chosen in a fixed order. A non-blank manual summary wins unless
            // UseChatContentForSummary is set. Next comes renderable rich content, and last the
            // trimmed Description, or an empty string when it is null. For example, a summary of "
            // Buy milk " with the flag off returns "Buy milk".
            if (!UseChatContentForSummary && !string.IsNullOrWhiteSpace(ContentSummary))
                return ContentSummary.Trim();

            // The rich content is parsed again on every read; the result is not cached.
            var doc = TaskContentPdfRenderer.ParseRichContent(RichContentXaml);
            if (UseChatContentForSummary && doc is not null && TaskContentPdfRenderer.HasRenderableContent(doc))
                return TaskContentPdfRenderer.GetPlainText(doc);

            return Description?.Trim() ?? string.Empty;
        }
    }

    [JsonIgnore]
    public bool HasLongContentPreview
    {
        get
        {
            // Uses the same branch order as ContentPreviewText, so this flag describes the text
            // that is actually shown. A trimmed summary of 73 characters returns true, and one of
            // 72 returns false.
            if (!UseChatContentForSummary && !string.IsNullOrWhiteSpace(ContentSummary))
                return ContentSummary.Trim().Length > 72;

            var doc = TaskContentPdfRenderer.ParseRichContent(RichContentXaml);
            if (UseChatContentForSummary && doc is not null && TaskContentPdfRenderer.HasRenderableContent(doc))
                return TaskContentPdfRenderer.ContainsImages(doc) || TaskContentPdfRenderer.GetPlainText(doc).Length > 72;

            // When Description is null, the lifted comparison of a null length with 72 is false.
            return Description?.Trim().Length > 72;
        }
    }

    /// <summary>Zda je na úloze uložen autor poslední editace.</summary>
    [JsonIgnore]
    public bool HasSharedEditStamp
        => !string.IsNullOrWhiteSpace(LastEditedBy) && LastEditedAt.HasValue;

    [JsonIgnore]
    public Project? Project { get; set; }

    [ObservableProperty]                                                         private int _sortOrder;

    // Kanban
    [ObservableProperty]                                                         private int? _projectId;

    // Folder membership
    [ObservableProperty]                                                         private int? _folderId;

    [JsonIgnore]
    public Folder? Folder { get; set; }

    // Linked file
    [ObservableProperty]                                                         private string? _linkedFilePath;
    [ObservableProperty]                                                         private string? _linkUrl;
    [ObservableProperty]                                                         private string? _linkLabel;
    [ObservableProperty, NotifyPropertyChangedFor(nameof(EffectiveLinkColor))]   private string? _linkColor;

    /// <summary>
    /// A blank or null LinkColor falls back to the fixed default hex colour.
    /// </summary>
    public string EffectiveLinkColor => string.IsNullOrWhiteSpace(LinkColor) ? "#2563EB" : LinkColor!;

    /// <summary>
    /// Uses local time taken when the object is constructed.
    /// </summary>
    public DateTime CreatedAt { get; set; } = DateTime.Now;
    public List<SubTask> SubTasks { get; set; } = [];

    /// <summary>
    /// These counts are recomputed from SubTasks on every read.
    /// </summary>
    [JsonIgnore] public int  CompletedSubTaskCount => SubTasks.Count(s => s.IsCompleted);
    [JsonIgnore] public int  SubTaskCount          => SubTasks.Count;
    [JsonIgnore] public bool HasSubTasks           => SubTasks.Count > 0;

    [JsonIgnore]
    public bool IsOverdue => !IsCompleted && DueDate.HasValue && DueDate.Value.Date < DateTime.Today;

    [JsonIgnore]
    public IEnumerable<string> TagList =>
        (Tags ?? string.Empty)
            .Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);

    // Keep Status and IsCompleted in sync
    partial void OnIsCompletedChanged(bool value)
    {
        // The hooks end after one round because the generated setters skip values that have not
        // changed. For example, setting IsCompleted to true sets Status to Completed, and
        // OnStatusChanged then writes true again, which changes nothing. Clearing IsCompleted
        // resets a Completed task to NotStarted and leaves any other status untouched.
        if (value && Status != TaskState.Completed) Status = TaskState.Completed;
        else if (!value && Status == TaskState.Completed) Status = TaskState.NotStarted;
    }

    /// <summary>
    /// Any status other than Completed clears IsCompleted. The resulting
    /// OnIsCompletedChanged(false) call finds Status is no longer Completed and does nothing.
    /// </summary>
    partial void OnStatusChanged(TaskState value)
        => IsCompleted = value == TaskState.Completed;
}
