using System;
using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models
{
    /// <summary>
    /// One saved AI chat, with its messages and model history serialized as JSON.
    /// </summary>
    public partial class AiConversation : ObservableObject
    {
        [ObservableProperty] private string _title = "محادثة جديدة";
        [ObservableProperty] private string _draftTitle = string.Empty;
        [ObservableProperty] private bool _isRenaming;

        public int Id { get; set; }
        public int UserId { get; set; }
        /// <summary>
        /// Both JSON fields start as an empty array, so a new conversation deserializes to no
        /// messages and no history.
        /// </summary>
        public string MessagesJson { get; set; } = "[]";
        public string HistoryJson { get; set; } = "[]";
        /// <summary>
        /// Timestamps are local time, not UTC.
        /// </summary>
        public DateTime CreatedAt { get; set; } = DateTime.Now;
        public DateTime UpdatedAt { get; set; } = DateTime.Now;
    }
}
