using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models;

public partial class Folder : ObservableObject, ISyncable
{
    public int Id { get; set; }
    public int UserId { get; set; }
    [ObservableProperty] private string _name = string.Empty;
    [ObservableProperty] private string _color = "#FFC83D";
    public int? ParentId { get; set; }
    /// <summary>A top-level "drive" that holds folders; it never moves under another folder.</summary>
    public bool IsContainer { get; set; }
    public string? IconKind { get; set; }
    [ObservableProperty] private bool _isFavorite;
    [ObservableProperty] private string? _tagColor;
    /// <summary>The Windows folder this folder mirrors; null when it lives only in the app.</summary>
    public string? LinkedPath { get; set; }
    public DateTime CreatedAt { get; set; } = DateTime.Now;
    public string SyncUid { get; set; } = Guid.NewGuid().ToString();
    public bool SyncDirty { get; set; } = true;
    public bool SyncEverSynced { get; set; }

    /// <summary>The folder's path from its container, set by whoever lists it; not stored.</summary>
    public string DisplayPath { get; set; } = string.Empty;
}
