/*
 * Holds one chat bubble's observable text and edit state. The flags choose its style, and an
 * optional list of task and note matches is shown only when it has entries.
 */
using System.Collections.Generic;
using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models
{
    /// <summary>
    /// One bubble in the AI chat view.
    /// IsUser / IsActionLog / IsReasoning determine which style is drawn.
    /// </summary>
    public partial class AiChatMessage : ObservableObject
    {
        [ObservableProperty] private string _text = string.Empty;
        [ObservableProperty] private bool _isEditing;
        [ObservableProperty] private string _draftText = string.Empty;

        public bool IsUser { get; set; }
        public bool IsActionLog { get; set; }
        public bool IsReasoning { get; set; }

        public int HistoryCheckpoint { get; set; }

        public List<AiSearchResultItem>? SearchResults { get; set; }
        /// <summary>
        /// This is true only when SearchResults is non-null and holds at least one item, so both
        /// null and empty lists hide the results.
        /// </summary>
        public bool HasSearchResults => SearchResults is { Count: > 0 };
    }

    public class AiSearchResultItem
    {
        public string Title { get; set; } = string.Empty;
        public string Subtitle { get; set; } = string.Empty;
        public bool IsNote { get; set; }
        /// <summary>
        /// IsNote alone picks both the label and the colour, so the two always agree.
        /// </summary>
        public string TypeLabel => IsNote ? "ملاحظة" : "مهمة";
        public string TypeColor => IsNote ? "#7C3AED" : "#2563EB";
    }
}
