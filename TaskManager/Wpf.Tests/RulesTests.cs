/*
 * Checks the guard rules shared by the services. These cover calls without a signed-in user, ids
 * that name another user's row or no row, clashing names for tasks and folders linked to disk, and
 * folder moves that would form a cycle. Each test seeds data through a fresh DbContext or the
 * services and makes the calls. It then reads the database or the linked directory again to prove
 * nothing else changed. Services come from AppHarness.Get, while the cross-context edit resolves
 * TaskService from a scope of its own.
 */
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>The rules the services' jobs rest on: a signed-in user, ids of one's own, names that don't clash, moves that make no cycle.</summary>
public class RulesTests
{
    [Fact]
    public async Task NothingIsReadOrWrittenWithoutASignedInUser()
    {
        // No one is signed in here, so each listed call must throw InvalidOperationException,
        // whether it adds, lists, counts, or acts on an id such as 1.
        using var h = new AppHarness(userName: null);
        Func<Task>[] calls =
        [
            () => h.Get<TaskService>().GetAllAsync(),
            () => h.Get<TaskService>().AddAsync(new TaskItem { Title = "مهمة" }),
            () => h.Get<ProjectService>().AddAsync(new Project { Name = "مشروع" }),
            () => h.Get<FolderService>().AddAsync("مجلد"),
            () => h.Get<FolderService>().EnsurePathAsync(["2026"], null, null),
            () => h.Get<StickyNoteService>().AddAsync("#FDE68A", 0, 0),
            () => h.Get<TrashService>().CountAsync(),
            () => h.Get<TrashService>().DeleteForeverAsync(1),
            () => h.Get<TrashService>().RestoreAsync(1),
            () => h.Get<AppointmentService>().GetDueAsync(DateTime.Now),
            () => h.Get<AlarmService>().GetDueAsync(DateTime.Now),
            () => h.Get<TimeTrackingService>().StartAsync(1),
            () => h.Get<AiConversationService>().CreateAsync()
        ];
        foreach (var call in calls)
            await Assert.ThrowsAsync<InvalidOperationException>(call);

        // The reminder timer and the activity feed stay quiet instead.
        Assert.Empty(await h.Get<TaskService>().GetDueRemindersAsync(DateTime.Now));
        var log = new ActivityLogService(h.Session);
        log.Log("opened", "ملف");
        Assert.Empty(log.GetRecent());
        // Reading the tables directly shows the throwing Add calls left no row behind.
        using var db = h.FreshDb();
        Assert.Empty(db.Tasks);
        Assert.Empty(db.Folders);
    }

    [Fact]
    public async Task IdsOfAnotherUserOrOfNothingChangeNothing()
    {
        using var h = new AppHarness();
        // A new Guid in the email keeps this user distinct from the harness user.
        var other = new User { Name = "آخر", Email = Guid.NewGuid().ToString("N") + "@example.com" };
        using (var db = h.FreshDb())
        {
            db.Users.Add(other);
            db.SaveChanges();
            // Every kind of row gets one copy owned by the other user. The last trash entry
            // belongs to the signed-in user but has kind file.
            db.AddRange(
                new TaskItem { UserId = other.Id, Title = "له" }, new Folder { UserId = other.Id, Name = "له" },
                new Project { UserId = other.Id, Name = "له" }, new StickyNote { UserId = other.Id, Title = "له" },
                new Appointment { UserId = other.Id, Title = "له", StartAt = DateTime.Now }, new Alarm { UserId = other.Id, Title = "له" },
                new AiConversation { UserId = other.Id, Title = "له" }, new TrashEntry { UserId = other.Id, Kind = "task", Title = "له", Payload = "{}" },
                new TrashEntry { UserId = h.User.Id, Kind = "file", Title = "ملف", Payload = "{}" });
            db.SaveChanges();
        }
        // Id 1 is tried against the other user's rows and 999 against nothing. The reads at the
        // end show every seeded row unchanged.
        const int id = 1;

        Assert.Null(await h.Get<TaskService>().SetCompletedAsync(id, true));
        Assert.Null(await h.Get<TaskService>().SetStatusAsync(999, TaskState.Completed));
        await h.Get<TaskService>().DeleteAsync(id);
        await h.Get<FolderService>().UpdateAsync(id, "لي", "#000000");
        await h.Get<FolderService>().DeleteAsync(id);
        await h.Get<ProjectService>().DeleteAsync(id);
        await h.Get<StickyNoteService>().DeleteAsync(id);
        await h.Get<AppointmentService>().MarkReminderFiredAsync(id);
        await h.Get<AlarmService>().MarkFiredAsync(id);
        await h.Get<AiConversationService>().RenameAsync(id, "لي");
        await h.Get<TimeTrackingService>().StopAsync(999);
        // RestoreAsync reports failure with a message string instead of throwing. It returns one
        // message for an entry the user has no claim to and another for the entry of kind file.
        Assert.Equal("العنصر غير موجود في السلة.", await h.Get<TrashService>().RestoreAsync(id));
        Assert.Equal("نوع غير معروف.", await h.Get<TrashService>().RestoreAsync(2));

        using var check = h.FreshDb();
        Assert.Equal(("له", false), (check.Tasks.Single().Title, check.Tasks.Single().IsCompleted));
        Assert.Equal(("له", "له", "له"), (check.Folders.Single().Name, check.Projects.Single().Name, check.StickyNotes.Single().Title));
        Assert.Equal((false, false, "له"), (check.Appointments.Single().ReminderFired, check.Alarms.Single().Fired, check.AiConversations.Single().Title));
        // Both trash entries remain, so neither failed restore removed its entry.
        Assert.Equal(["له", "ملف"], check.TrashEntries.OrderBy(e => e.Id).Select(e => e.Title));
    }

    [Fact]
    public async Task ClashingNamesGetANumberOrLeaveTheDiskAlone()
    {
        using var h = new AppHarness();
        var folder = await h.LinkedFolderAsync();
        var tasks = h.Get<TaskService>();
        await tasks.AddAsync(new TaskItem { Title = "تقرير", FolderId = folder.Id });
        // A second task with the same title in a linked folder gets its marker file named with "
        // (2)" before the .tmge extension, not the first task's file.
        var second = await tasks.AddAsync(new TaskItem { Title = "تقرير", FolderId = folder.Id });
        Assert.Equal(Path.Combine(folder.LinkedPath!, "تقرير (2).tmge"), second.LinkedFilePath);

        // An edit from a context that doesn't track the task rewrites the title, and the marker keeps its name.
        using (var scope = h.Services.CreateScope())
        using (var copy = h.FreshDb())
            await scope.ServiceProvider.GetRequiredService<TaskService>().UpdateAsync(copy.Tasks.Single(t => t.Id == second.Id));
        // Exactly the two markers remain, so the update from another context neither renamed the
        // numbered file to the plain title nor added a third.
        Assert.Equal(["تقرير (2).tmge", "تقرير.tmge"], Directory.GetFiles(folder.LinkedPath!).Select(Path.GetFileName).Order());

        // A folder named like an existing directory takes that directory; renaming onto one leaves the disk as it is.
        var folders = h.Get<FolderService>();
        Directory.CreateDirectory(Path.Combine(folder.LinkedPath!, "أرشيف"));
        var archive = await folders.AddAsync("أرشيف", folder.Id);
        var drafts = await folders.AddAsync("مسودات", folder.Id);
        // Renaming the drafts folder onto the archive's name changes only its stored Name. Its
        // LinkedPath and directory keep the old name, so two folders now share a name while their
        // directories stay apart.
        await folders.UpdateAsync(drafts.Id, "أرشيف", drafts.Color);

        using var db = h.FreshDb();
        Assert.Equal(Path.Combine(folder.LinkedPath!, "أرشيف"), archive.LinkedPath);
        Assert.Equal(("أرشيف", Path.Combine(folder.LinkedPath!, "مسودات")), (db.Folders.Find(drafts.Id)!.Name, db.Folders.Find(drafts.Id)!.LinkedPath));
        Assert.True(Directory.Exists(Path.Combine(folder.LinkedPath!, "مسودات")));
    }

    [Fact]
    public async Task AFolderNeverMovesIntoItselfNorAContainerAnywhere()
    {
        using var h = new AppHarness();
        var service = h.Get<FolderService>();
        var folder = await service.AddAsync("أعلى");
        var child = await service.AddAsync("وسط", folder.Id);
        var grandchild = await service.AddAsync("أسفل", child.Id);
        // AddAsync with no parent still gives the top folder a ParentId: the container that is the
        // first Folder row, whose own parent is null.
        var container = folder.ParentId!.Value;

        // Each move is refused with false: onto itself, under its own grandchild, the container
        // under its child, and under an id with no folder.
        Assert.False(await service.MoveAsync(folder.Id, folder.Id));
        Assert.False(await service.MoveAsync(folder.Id, grandchild.Id));
        Assert.False(await service.MoveAsync(container, folder.Id));
        Assert.False(await service.MoveAsync(child.Id, 999));

        using var db = h.FreshDb();
        // In Id order the parents are null for the container, then the container, the top folder
        // and the middle folder. This is the chain the AddAsync calls built, so no refused move
        // touched it.
        Assert.Equal(new int?[] { null, container, folder.Id, child.Id }, db.Folders.OrderBy(f => f.Id).Select(f => f.ParentId));
    }
}
