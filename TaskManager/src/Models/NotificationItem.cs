/*
 * In-app notification. Only IsRead raises change notifications. The title, message and creation
 * time are plain properties.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models;

public partial class NotificationItem : ObservableObject
{
    [ObservableProperty] private bool _isRead;

    public string Title { get; set; } = string.Empty;
    public string Message { get; set; } = string.Empty;
    public DateTime CreatedAt { get; set; } = DateTime.Now;
}
