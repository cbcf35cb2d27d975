using System.Text.Json.Serialization;
using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models;

public partial class StickyNote : ObservableObject, ISyncable
{
    public int Id { get; set; }
    public int UserId { get; set; }
    [ObservableProperty] private string _title = string.Empty;
    /// <summary>The plain-text copy of the note; the formatted text is in ContentRichXaml.</summary>
    [ObservableProperty] private string _content = string.Empty;
    [ObservableProperty] private string? _contentRichXaml;
    [ObservableProperty] private string _color = "#FDE68A";
    public double Left { get; set; } = 120;
    public double Top { get; set; } = 120;
    public double Width { get; set; } = 260;
    public double Height { get; set; } = 260;
    public bool IsOpen { get; set; }
    [ObservableProperty] private DateTime? _dueDate;
    public DateTime CreatedAt { get; set; } = DateTime.Now;
    public DateTime UpdatedAt { get; set; } = DateTime.Now;
    [ObservableProperty] private int _sortOrder;
    [ObservableProperty] private int? _folderId;
    [ObservableProperty] private int? _projectId;

    [JsonIgnore]
    public Folder? Folder { get; set; }

    [JsonIgnore]
    public Project? Project { get; set; }

    [ObservableProperty] private string? _linkUrl;
    [ObservableProperty] private string? _linkLabel;
    [ObservableProperty, NotifyPropertyChangedFor(nameof(EffectiveLinkColor))] private string? _linkColor;

    /// <summary>Falls back to the same blue as a task's link.</summary>
    public string EffectiveLinkColor => string.IsNullOrWhiteSpace(LinkColor) ? "#2563EB" : LinkColor!;

    public string SyncUid { get; set; } = Guid.NewGuid().ToString();
    public bool SyncDirty { get; set; } = true;
    public bool SyncEverSynced { get; set; }
}
