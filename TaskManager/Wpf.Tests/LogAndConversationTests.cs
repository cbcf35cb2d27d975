/*
 * Checks the activity feed and saved assistant conversations against one AppHarness database per
 * test. The feed test logs through a single ActivityLogService, reads it back, then adds rows and
 * a second user through a fresh DbContext and switches the session between users. This shows the
 * row cap and the per-user filter. The conversation test creates, saves, renames and deletes
 * through the service, then reads the stored rows and the trash table directly.
 */
using Microsoft.EntityFrameworkCore;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>The activity feed (ActivityLogService) and the assistant's saved conversations (AiConversationService).</summary>
public class LogAndConversationTests
{
    [Fact]
    public void TheActivityLogListsNewestFirstAndKeepsFiveHundredRowsAUser()
    {
        using var h = new AppHarness();
        // A singleton over the session alone, as App joins it.
        var log = new ActivityLogService(h.Session);
        log.Log("opened", "أ.pdf", fileId: 1, folderId: 7);
        log.Log("moved", "ب.pdf", "إلى الأرشيف", fileId: 2);
        log.Log("edited", "ج.txt", fileId: 3);
        log.Log("opened", "أ.pdf", fileId: 1);

        var recent = log.GetRecent();
        // GetRecent lists newest first, so the second "opened" entry leads and the first logged
        // entry comes last.
        Assert.Equal(["opened", "edited", "moved", "opened"], recent.Select(e => e.Kind));
        Assert.Equal(("إلى الأرشيف", 2, null), (recent[2].Detail, recent[2].FileId, recent[2].FolderId));
        // A move is not a "recent file", and a file opened twice counts once.
        Assert.Equal([1, 3], log.RecentFileIds(10));

        using (var db = h.FreshDb())
        {
            // One statement inserts 500 rows for this user, all with the same fixed time, so with
            // the four entries above the table holds 504 rows before the next Log.
            db.Database.ExecuteSql($"""
                WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 500)
                INSERT INTO FolderActivities (UserId, At, Kind, Title) SELECT {h.User.Id}, '2026-01-01T00:00:00', 'added', 'قديم' || i FROM n
                """);
            // This second user exists only so the sign-in further down has another account to
            // switch to.
            db.Users.Add(new User { Name = "آخر", Email = Guid.NewGuid().ToString("N") + "@example.com" });
            db.SaveChanges();
        }
        log.Log("added", "جديد");
        // After one more entry, 505 rows have been written, yet the feed still returns 500 (the
        // limit passed is 1000). The newest row is the new entry, and the oldest left is the
        // second seeded row.
        Assert.Equal(500, log.GetRecent(1000).Count);
        Assert.Equal(("جديد", "قديم2"), (log.GetRecent(1000)[0].Title, log.GetRecent(1000)[^1].Title));

        // Switching the session changes what the same log instance reads and writes, so the other
        // user sees only his own entry. Switching back shows the 500 rows untouched by his write.
        h.Session.SignIn(h.FreshDb().Users.Single(u => u.Name == "آخر"));
        log.Log("opened", "له");
        Assert.Equal(["له"], log.GetRecent().Select(e => e.Title));
        h.Session.SignIn(h.User);
        Assert.Equal(500, log.GetRecent(1000).Count);
    }

    [Fact]
    public async Task ConversationsAreListedLatestFirstSavedRenamedAndDeletedToTheTrash()
    {
        using var h = new AppHarness();
        var service = h.Get<AiConversationService>();
        var first = await service.CreateAsync();
        var second = await service.CreateAsync();

        // Saving the first conversation after the second was created puts it on top, so the list
        // follows the latest change, not creation order. The rename below then lifts the second
        // back up.
        first.MessagesJson = "[{\"role\":\"user\",\"text\":\"مرحبا\"}]";
        await service.SaveAsync(first);
        Assert.Equal([first.Id, second.Id], (await service.GetAllAsync()).Select(c => c.Id));

        await service.RenameAsync(second.Id, "خطة الأسبوع");
        Assert.Equal([second.Id, first.Id], (await service.GetAllAsync()).Select(c => c.Id));

        await service.DeleteAsync(second.Id);

        using var db = h.FreshDb();
        // Delete removes the row and leaves a trash entry of kind conversation carrying the
        // renamed title. Only the first conversation stays, with its saved messages.
        Assert.Equal((h.User.Id, first.MessagesJson), (db.AiConversations.Single().UserId, db.AiConversations.Single().MessagesJson));
        Assert.Equal(("conversation", "خطة الأسبوع"), (db.TrashEntries.Single().Kind, db.TrashEntries.Single().Title));
    }
}
