namespace TaskManager.Models;

/// <summary>
/// One chat bubble in the personal conversation view. Wraps a <see cref="SharedNote"/> and decodes
/// its content: replies embed the quoted message (marker + author + quoted text + separator), and
/// deleted messages have their text replaced with a sentinel.
/// </summary>
public class ChatMessage
{
    /// <summary>
    /// Reply content is laid out as ↩author»snippet␟text.
    /// </summary>
    private const char QuoteMarker = '↩';
    private const char QuoteSeparator = '␟';
    private const char AuthorSeparator = '»';
    public const string DeletedMarker = "[[deleted]]";

    public SharedNote Note { get; }
    public bool IsOwnMessage { get; }

    public string AuthorName => Note.AuthorName;
    public string TimeDisplay => Note.CreatedAt.ToLocalTime().ToString("h:mm tt");

    /// <summary>The body text with any quote prefix and the deleted sentinel already stripped.</summary>
    public string DisplayText { get; }

    /// <summary>Non-null for reply messages only.</summary>
    public string? QuotedAuthor { get; }
    public string? QuotedText { get; }

    /// <summary>The sender's own profile picture for sent bubbles; null for received messages.</summary>
    public string? OwnPicturePath { get; }
    /// <summary>Sender avatar fallback color, computed once.</summary>
    public string AvatarColor { get; }

    public bool IsDeleted { get; }

    private static readonly TimeSpan EditWindow = TimeSpan.FromMinutes(15);

    /// <summary>
    /// Compares against UtcNow, so CreatedAt is expected in UTC, as TimeDisplay's ToLocalTime also
    /// implies.
    /// </summary>
    public bool CanEdit => IsOwnMessage && !IsDeleted && (DateTime.UtcNow - Note.CreatedAt) <= EditWindow;
    public bool CanDelete => IsOwnMessage && !IsDeleted;
    public bool CanPermanentlyDelete => IsOwnMessage && IsDeleted;
    /// <summary>
    /// Only someone else's deleted message hides the menu.
    /// </summary>
    public bool ShowMenuButton => !IsDeleted || IsOwnMessage;

    /// <summary>
    /// Delivery state of this message, used for the status icon on our own sent bubbles.
    /// </summary>
    public MessageDeliveryStatus Status { get; set; }

    public ChatMessage(SharedNote note, bool isOwnMessage, string? ownPicturePath)
    {
        Note = note;
        IsOwnMessage = isOwnMessage;
        OwnPicturePath = isOwnMessage ? ownPicturePath : null;
        AvatarColor = AuthorColors.For(note.AuthorName);

        // Null content is shown as an empty bubble.
        var raw = note.Content ?? string.Empty;

        // Only an exact match counts as deleted. Surrounding whitespace makes it ordinary text.
        if (raw == DeletedMarker)
        {
            IsDeleted = true;
            DisplayText = "تم حذف هذه الرسالة";
            return;
        }

        if (raw.Length > 0 && raw[0] == QuoteMarker)
        {
            var sepIdx = raw.IndexOf(QuoteSeparator);
            // The author separator is searched only between the marker and the quote separator, so
            // a » in the body is ignored.
            var authorEnd = sepIdx > 0 ? raw.IndexOf(AuthorSeparator, 1, sepIdx - 1) : -1;
            // If either separator is missing, the whole raw string, marker included, is shown as
            // plain text.
            if (sepIdx > 0 && authorEnd > 0)
            {
                QuotedAuthor = raw.Substring(1, authorEnd - 1);
                QuotedText = raw.Substring(authorEnd + 1, sepIdx - (authorEnd + 1));
                DisplayText = raw.Substring(sepIdx + 1);
                return;
            }
        }

        DisplayText = raw;
    }

    /// <summary>Builds the content string to store for a reply.</summary>
    public static string BuildReplyContent(string quotedAuthor, string quotedSnippet, string text)
    {
        // The author must not contain » or ␟, and the snippet must not contain ␟, or the
        // constructor splits the quote at the wrong place.
        const int MaxSnippet = 80;
        // A 100-char snippet is stored as its first 80 chars plus "…", 81 in all.
        if (quotedSnippet.Length > MaxSnippet) quotedSnippet = quotedSnippet.Substring(0, MaxSnippet) + "…";
        return $"{QuoteMarker}{quotedAuthor}{AuthorSeparator}{quotedSnippet}{QuoteSeparator}{text}";
    }
}
