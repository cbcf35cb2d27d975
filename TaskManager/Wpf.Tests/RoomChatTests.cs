/*
 * Exercises room chat between two accounts that sign up on the test server and join one fresh room
 * code through RoomSyncService before every test. One harness writes through GroupSyncService and
 * the other mostly reads. Each fetched note is wrapped in ChatMessage to check how a bubble reads
 * reply quotes, the deletion marker and menu flags. Receipts the reader sends are folded by
 * GroupSyncService.StatusOf into a delivery status for the sender's note.
 */
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>
/// The room chat through GroupSyncService, as the shared notes page calls it, between two members
/// of one room: ريم sends, edits and deletes, خالد lists, replies and sends receipts. The page's
/// view model (a DispatcherTimer) can't be built here; the bubbles are its ChatMessage.
/// </summary>
[Collection("Server")]
public class RoomChatTests : IAsyncLifetime
{
    /// <summary>
    /// A new Guid cut to eight upper-case characters gives each test instance a room of its own,
    /// because the server keeps its state across tests.
    /// </summary>
    private readonly string _room = Guid.NewGuid().ToString("N")[..8].ToUpperInvariant();
    private AppHarness _sender = null!, _reader = null!;

    private GroupSyncService Sender => _sender.Get<GroupSyncService>();
    private GroupSyncService Reader => _reader.Get<GroupSyncService>();

    /// <summary>Each harness is built after the one before has signed up (see RoomTests).</summary>
    public async Task InitializeAsync()
    {
        // userName: null leaves the harness signed out, so SignUpAsync registers a server account
        // and signs it in. Both accounts are then needed for the joins below.
        _sender = new AppHarness(userName: null);
        await ServerFixture.SignUpAsync(_sender, "ريم");
        _reader = new AppHarness(userName: null);
        await ServerFixture.SignUpAsync(_reader, "خالد");
        await _sender.Get<RoomSyncService>().JoinAsync(_room);
        await _reader.Get<RoomSyncService>().JoinAsync(_room);
    }

    public Task DisposeAsync()
    {
        _sender.Dispose();
        _reader.Dispose();
        return Task.CompletedTask;
    }

    private SharedNote Note(string author, string content) => new() { RoomCode = _room, AuthorName = author, Content = content };

    [Fact]
    public async Task AMessageReachesTheOtherMemberAndHisReplyQuotesIt()
    {
        var note = Note("ريم", "هل انتهت المسودة؟");
        await Sender.SendNoteAsync(note);

        var received = new ChatMessage(Assert.Single(await Reader.GetNotesAsync(_room)), isOwnMessage: false, ownPicturePath: null);
        Assert.Equal((note.Id, note.CreatedAt, "ريم", "هل انتهت المسودة؟"), (received.Note.Id, received.Note.CreatedAt, received.AuthorName, received.DisplayText));
        // BuildReplyContent packs the quoted author, the quoted text and the answer into one
        // content string. The sender's side parses it back into QuotedAuthor, QuotedText and
        // DisplayText.
        await Reader.SendNoteAsync(Note("خالد", ChatMessage.BuildReplyContent(received.AuthorName, received.DisplayText, "نعم، أرسلتها")));

        var reply = new ChatMessage((await Sender.GetNotesAsync(_room)).Single(n => n.AuthorName == "خالد"), false, null);
        Assert.Equal(("ريم", "هل انتهت المسودة؟", "نعم، أرسلتها"), (reply.QuotedAuthor, reply.QuotedText, reply.DisplayText));
    }

    [Fact]
    public async Task TheSenderEditsHisMessageDeletesItAndThenDeletesItForGood()
    {
        var note = Note("ريم", "الاجتماع الساعة 3");
        await Sender.SendNoteAsync(note);
        await Sender.UpdateNoteAsync(note.Id, "الاجتماع الساعة 4");
        Assert.Equal("الاجتماع الساعة 4", Assert.Single(await Reader.GetNotesAsync(_room)).Content);

        // Deleting is an update to DeletedMarker, not a removal. The reader still gets the note,
        // shown as deleted without a menu button, and only the author's own bubble offers a
        // permanent delete.
        await Sender.UpdateNoteAsync(note.Id, ChatMessage.DeletedMarker);
        var seen = new ChatMessage(Assert.Single(await Reader.GetNotesAsync(_room)), false, null);
        Assert.Equal((true, false), (seen.IsDeleted, seen.ShowMenuButton));
        Assert.True(new ChatMessage(Assert.Single(await Sender.GetNotesAsync(_room)), true, null).CanPermanentlyDelete);

        await Sender.DeleteNoteAsync(note.Id);
        Assert.Empty(await Reader.GetNotesAsync(_room));
    }

    [Fact]
    public async Task TheOtherMembersReceiptsShowHowFarTheMessageGot()
    {
        var note = Note("ريم", "تذكير بالموعد");
        await Sender.SendNoteAsync(note);
        // With no receipts yet the status is Sent. A delivered receipt lifts it to Delivered, and
        // a read receipt from the same reader lifts it to Read while leaving a single receipt row.
        Assert.Equal(MessageDeliveryStatus.Sent, GroupSyncService.StatusOf(note.Id, await Sender.GetNoteReceiptsAsync(_room)));

        await Reader.SendNoteReceiptAsync(note.Id, "خالد", "delivered");
        Assert.Equal(MessageDeliveryStatus.Delivered, GroupSyncService.StatusOf(note.Id, await Sender.GetNoteReceiptsAsync(_room)));
        await Reader.SendNoteReceiptAsync(note.Id, "خالد", "read");
        var receipt = Assert.Single(await Sender.GetNoteReceiptsAsync(_room));
        Assert.Equal(("خالد", MessageDeliveryStatus.Read), (receipt.ReaderName, GroupSyncService.StatusOf(note.Id, [receipt])));
        // Each lists the receipts of his own messages only.
        Assert.Empty(await Reader.GetNoteReceiptsAsync(_room));
    }
}
