using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using TaskManager.Models;
using TaskManager.Services;

namespace TaskManager.ViewModels;

/// <summary>
/// The room chat: the configured room's messages as bubbles, polled while the user is in a room,
/// with receipts sent for the others' messages and read back for the user's own.
/// </summary>
public partial class SharedNotesViewModel : ObservableObject
{
    private readonly GroupSyncService _groupSyncService;
    private readonly SharedNotesConfigService _syncConfigService;
    private readonly UserSession _session;
    private readonly System.Windows.Threading.DispatcherTimer _pollTimer;
    // The receipt last sent for each of the others' messages, so each status is sent once.
    private readonly Dictionary<string, string> _sentReceipts = new();

    public ObservableCollection<ChatMessage> Messages { get; } = new();

    [ObservableProperty]
    private string _draft = string.Empty;

    /// <summary>The message the draft answers; its author and text are quoted above the reply.</summary>
    [ObservableProperty]
    private ChatMessage? _replyingTo;

    /// <summary>The own message the draft replaces.</summary>
    [ObservableProperty]
    private ChatMessage? _editing;

    /// <summary>Why the page can't reach the room chat; null when it can.</summary>
    [ObservableProperty]
    private string? _unavailableReason;

    /// <summary>Set by the tab while the page shows: the others' messages are then read, not only delivered.</summary>
    [ObservableProperty]
    private bool _isOpen;

    private string OwnName => _session.CurrentUser?.Name ?? "مستخدم";

    public SharedNotesViewModel(GroupSyncService groupSyncService, SharedNotesConfigService syncConfigService, UserSession session)
    {
        _groupSyncService = groupSyncService;
        _syncConfigService = syncConfigService;
        _session = session;
        _pollTimer = new System.Windows.Threading.DispatcherTimer { Interval = TimeSpan.FromSeconds(15) };
        _pollTimer.Tick += async (_, _) => await RefreshAsync();
    }

    partial void OnIsOpenChanged(bool value)
    {
        if (value) _ = LoadAsync();
    }

    /// <summary>Reads the room settings again, so a room joined since shows when the tab opens.</summary>
    public async Task LoadAsync()
    {
        await RefreshAsync();
        if (UnavailableReason == null)
            _pollTimer.Start();
        else
            _pollTimer.Stop();
    }

    /// <summary>The room code, or null with <see cref="UnavailableReason"/> set.</summary>
    private string? RoomCode()
    {
        var config = _syncConfigService.Load();
        UnavailableReason = !config.DataSyncEnabled || string.IsNullOrWhiteSpace(config.RoomCode)
            ? "لست في غرفة: فعّل المزامنة وأدخل رمز الغرفة في الإعدادات لتبدأ المحادثة."
            : string.IsNullOrEmpty(_session.CurrentUser?.ServerAccessToken)
                ? "المحادثة تحتاج إلى حساب على الخادم: سجّل الدخول به لتستخدمها."
                : null;
        return UnavailableReason == null ? config.RoomCode.Trim() : null;
    }

    private async Task RefreshAsync()
    {
        if (RoomCode() is not { } room)
        {
            Messages.Clear();
            return;
        }

        try
        {
            var notes = await _groupSyncService.GetNotesAsync(room);
            var receipts = await _groupSyncService.GetNoteReceiptsAsync(room);
            var ownPicture = _session.CurrentUser?.ProfilePicturePath;
            Messages.Clear();
            // The receipts are those of own messages only, so the others' stay at Sent.
            foreach (var note in notes.OrderBy(n => n.CreatedAt))
                Messages.Add(new ChatMessage(note, note.AuthorName == OwnName, ownPicture) { Status = GroupSyncService.StatusOf(note.Id, receipts) });

            var status = IsOpen ? "read" : "delivered";
            foreach (var message in Messages.Where(m => !m.IsOwnMessage).ToList())
            {
                var sent = _sentReceipts.GetValueOrDefault(message.Note.Id);
                if (sent == "read" || sent == status) continue;
                await _groupSyncService.SendNoteReceiptAsync(message.Note.Id, OwnName, status);
                _sentReceipts[message.Note.Id] = status;
            }
        }
        catch
        {
            // Offline or refused: the last messages shown stay.
        }
    }

    /// <summary>Sends the draft (quoting the message replied to), or saves it over the message being edited.</summary>
    [RelayCommand]
    private async Task SendAsync()
    {
        var text = Draft.Trim();
        if (text.Length == 0 || RoomCode() is not { } room) return;
        // Past the edit window the bar closes and the text stays, to be sent as a new message.
        if (Editing is { CanEdit: false })
        {
            Editing = null;
            return;
        }
        try
        {
            if (Editing is { } editing)
            {
                await _groupSyncService.UpdateNoteAsync(editing.Note.Id, editing.QuotedAuthor == null
                    ? text
                    : ChatMessage.BuildReplyContent(editing.QuotedAuthor, editing.QuotedText!, text));
            }
            else
            {
                var content = ReplyingTo is { } quoted ? ChatMessage.BuildReplyContent(quoted.AuthorName, quoted.DisplayText, text) : text;
                await _groupSyncService.SendNoteAsync(new SharedNote { RoomCode = room, AuthorName = OwnName, Content = content });
            }
        }
        catch
        {
            // The draft stays for another try.
            return;
        }

        Draft = string.Empty;
        CancelReplyOrEdit();
        await RefreshAsync();
    }

    [RelayCommand]
    private void Reply(ChatMessage message)
    {
        CancelReplyOrEdit();
        ReplyingTo = message;
    }

    [RelayCommand]
    private void Edit(ChatMessage message)
    {
        if (!message.CanEdit) return;
        ReplyingTo = null;
        Editing = message;
        Draft = message.DisplayText;
    }

    [RelayCommand]
    private void CancelReplyOrEdit()
    {
        if (Editing != null) Draft = string.Empty;
        Editing = null;
        ReplyingTo = null;
    }

    /// <summary>The message stays in the room as "deleted"; its sender may then delete it for good.</summary>
    [RelayCommand]
    private async Task DeleteAsync(ChatMessage message)
    {
        if (!message.CanDelete) return;
        try { await _groupSyncService.UpdateNoteAsync(message.Note.Id, ChatMessage.DeletedMarker); }
        catch { return; }
        if (Editing?.Note.Id == message.Note.Id) CancelReplyOrEdit();
        await RefreshAsync();
    }

    [RelayCommand]
    private async Task PermanentlyDeleteAsync(ChatMessage message)
    {
        if (!message.CanPermanentlyDelete) return;
        try { await _groupSyncService.DeleteNoteAsync(message.Note.Id); }
        catch { return; }
        await RefreshAsync();
    }

    [RelayCommand]
    private void Copy(ChatMessage message)
    {
        // The clipboard can throw while another process holds it.
        try { System.Windows.Clipboard.SetText(message.DisplayText); }
        catch { }
    }
}
