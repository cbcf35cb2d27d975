/*
 * Observable project whose Name, Description, Color, Deadline, RemoteId and OwnerName raise change
 * notifications. It also carries the ISyncable fields and starts flagged dirty under a fresh GUID
 * SyncUid.
 */
using System.Text.Json.Serialization;
using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models;

public partial class Project : ObservableObject, ISyncable
{
    [ObservableProperty] private string _name = string.Empty;
    [ObservableProperty] private string? _description;
    [ObservableProperty] private string _color = "#3B82F6";
    [ObservableProperty] private DateTime? _deadline;
    [ObservableProperty] private string? _remoteId;
    [ObservableProperty] private string? _ownerName;

    public int Id { get; set; }
    public int UserId { get; set; }
    public bool SyncEverSynced { get; set; }
    public string SyncUid { get; set; } = Guid.NewGuid().ToString();
    public bool SyncDirty { get; set; } = true;
    public DateTime CreatedAt { get; set; } = DateTime.Now;

    /// <summary>
    /// Kept out of System.Text.Json output, so serialising a project does not include its tasks.
    /// </summary>
    [JsonIgnore]
    public List<TaskItem> Tasks { get; set; } = new();
}
