using System.Text.Json.Serialization;
using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models;

public partial class SubTask : ObservableObject
{
    public int Id { get; set; }
    [ObservableProperty] private string _title = string.Empty;
    [ObservableProperty] private bool _isCompleted;
    public int TaskItemId { get; set; }

    [JsonIgnore]
    public TaskItem? TaskItem { get; set; }
}
