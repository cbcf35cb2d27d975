/*
 * Tests sticky notes through StickyNoteService and the trash that the services' deletes fill, each
 * test on its own AppHarness. The services do the work, and a second context from FreshDb reads
 * what they saved. A delete leaves a TrashEntry of its kind and a SyncDeleteOutbox row.
 * RestoreAsync puts the row back and drops both. DeleteForeverAsync and EmptyAsync touch only the
 * signed-in user's entries, and GetAllAsync purges entries older than thirty days.
 */
using System.Reflection;
using Microsoft.EntityFrameworkCore;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>Sticky notes through StickyNoteService, and what the services' deletes leave in TrashService.</summary>
public class TrashTests
{
    [Fact]
    public async Task StickyNotesAreAddedEditedAndDeletedToTheTrash()
    {
        using var h = new AppHarness();
        var service = h.Get<StickyNoteService>();
        var note = await service.AddAsync("#A7F3D0", 40, 80, "فكرة");
        // Moving the stamp a day back lets the check below show that UpdateAsync sets UpdatedAt to
        // the current time.
        note.UpdatedAt = DateTime.Now.AddDays(-1);

        note.Content = "نص الملاحظة";
        await service.UpdateAsync(note);

        using (var db = h.FreshDb())
        {
            var saved = db.StickyNotes.Single();
            // The Top of 80 is the third argument of AddAsync, and a new note is saved open.
            Assert.Equal((h.User.Id, "فكرة", "نص الملاحظة", "#A7F3D0", 80d, true), (saved.UserId, saved.Title, saved.Content, saved.Color, saved.Top, saved.IsOpen));
            Assert.True(saved.UpdatedAt > DateTime.Now.AddMinutes(-1));
        }
        Assert.Equal([note.Id], (await service.GetAllAsync()).Select(n => n.Id));

        await service.DeleteAsync(note.Id);

        using var check = h.FreshDb();
        Assert.Empty(check.StickyNotes);
        // The trash entry keeps the note's title, so the list can name what was deleted.
        Assert.Equal(("note", "فكرة"), (check.TrashEntries.Single().Kind, check.TrashEntries.Single().Title));
        // The outbox row carries the note's SyncUid, which is how the server matches the row to
        // delete.
        Assert.Equal(note.SyncUid, check.SyncDeleteOutbox.Single().SyncUid);
    }

    [Fact]
    public async Task RestoreBringsBackEachKindAndCancelsItsCloudDelete()
    {
        using var h = new AppHarness();
        var (trash, tasks) = (h.Get<TrashService>(), h.Get<TaskService>());
        var folder = await h.Get<FolderService>().AddAsync("مجلد");
        var task = await tasks.AddAsync(new TaskItem { Title = "مهمة", FolderId = folder.Id, SubTasks = [new() { Title = "أ" }, new() { Title = "ب" }] });
        var project = new Project { Name = "مشروع" };
        await h.Get<ProjectService>().AddAsync(project);
        var note = await h.Get<StickyNoteService>().AddAsync("#FDE68A", 0, 0, "ملاحظة");
        var appointment = new Appointment { Title = "موعد" };
        await h.Get<AppointmentService>().AddAsync(appointment);
        var conversation = await h.Get<AiConversationService>().CreateAsync();

        // Deleting subtask "أ" before its task gives the trash a subtask entry that is newer than
        // the task entry.
        await tasks.DeleteSubTaskAsync(task.SubTasks[0].Id);
        await tasks.DeleteAsync(task.Id);
        // The task's folder goes while the task is in the trash.
        await h.Get<FolderService>().DeleteAsync(folder.Id);
        await h.Get<ProjectService>().DeleteAsync(project.Id);
        await h.Get<StickyNoteService>().DeleteAsync(note.Id);
        await h.Get<AppointmentService>().DeleteAsync(appointment.Id);
        await h.Get<AiConversationService>().DeleteAsync(conversation.Id);

        // Restores the newest entry of a kind and returns the service's message, which is null
        // when the restore succeeds.
        async Task<string?> Restore(string kind) => await trash.RestoreAsync((await trash.LatestIdsAsync(kind, 1)).Single());
        // A subtask waits for its task.
        Assert.NotNull(await Restore("subtask"));
        // The task comes back first, so the subtask that follows it succeeds.
        foreach (var kind in new[] { "task", "subtask", "project", "note", "appointment", "conversation" })
            Assert.Null(await Restore(kind));

        using var db = h.FreshDb();
        var restored = db.Tasks.Include(t => t.SubTasks).Single();
        // The folder is still in the trash, so the restored task comes back without a folder
        // rather than pointing at a missing one.
        Assert.Equal((task.Id, null), (restored.Id, restored.FolderId));
        // Both subtasks return: "ب" went with its task, and "أ" by its own restore.
        Assert.Equal(["أ", "ب"], restored.SubTasks.Select(s => s.Title).Order());
        Assert.Equal(("مشروع", "ملاحظة", "موعد", conversation.Id),
            (db.Projects.Single().Name, db.StickyNotes.Single().Title, db.Appointments.Single().Title, db.AiConversations.Single().Id));
        Assert.Equal("folder", db.TrashEntries.Single().Kind);
        // Only the folder's cloud delete is left, so each restore removed its own outbox row.
        Assert.Equal(["folder"], db.SyncDeleteOutbox.Select(o => o.EntityType));
    }

    [Fact]
    public async Task RestoringAFolderBringsBackWhatItHeld()
    {
        using var h = new AppHarness();
        var folders = h.Get<FolderService>();
        var folder = await folders.AddAsync("مجلد");
        var child = await folders.AddAsync("فرعي", folder.Id);
        await h.Get<TaskService>().AddAsync(new TaskItem { Title = "مهمة", FolderId = child.Id, SubTasks = [new() { Title = "فرعية" }] });
        await h.Get<StickyNoteService>().AddAsync("#FDE68A", 0, 0, folderId: folder.Id);
        using (var db = h.FreshDb())
        {
            // The file is added straight to the database, with no service, to show that the folder
            // delete and restore still reach it.
            db.FolderFiles.Add(new FolderFile { UserId = h.User.Id, FolderId = child.Id, Name = "ملف" });
            db.SaveChanges();
        }
        await folders.DeleteAsync(folder.Id);

        Assert.Null(await h.Get<TrashService>().RestoreAsync((await h.Get<TrashService>().LatestIdsAsync("folder", 1)).Single()));

        using var check = h.FreshDb();
        // The restored parent keeps its old ParentId, and the child stays under it.
        Assert.Equal((folder.ParentId, folder.Id), (check.Folders.Find(folder.Id)!.ParentId, check.Folders.Find(child.Id)!.ParentId));
        var task = check.Tasks.Include(t => t.SubTasks).Single();
        Assert.Equal((child.Id, "فرعية"), (task.FolderId, task.SubTasks.Single().Title));
        Assert.Equal(folder.Id, check.StickyNotes.Single().FolderId);
        // DeletedAt is null again, so the file is live, not just present.
        Assert.Equal((child.Id, null), (check.FolderFiles.Single().FolderId, check.FolderFiles.Single().DeletedAt));
        // One restore empties both tables, so nothing the folder held keeps its own entry or cloud
        // delete.
        Assert.Empty(check.TrashEntries);
        Assert.Empty(check.SyncDeleteOutbox);
    }

    [Fact]
    public async Task EntriesAreDeletedForeverOneByOneInBulkOrAllAtOnce()
    {
        using var h = new AppHarness();
        var (trash, tasks) = (h.Get<TrashService>(), h.Get<TaskService>());
        foreach (var title in new[] { "1", "2", "3", "4" })
            await tasks.DeleteAsync((await tasks.AddAsync(new TaskItem { Title = title })).Id);
        using (var db = h.FreshDb())
        {
            // An entry of another user must outlive every delete below.
            db.TrashEntries.Add(new TrashEntry { UserId = h.User.Id + 1, Kind = "task", Title = "لغيره" });
            db.SaveChanges();
        }
        // Ids are newest first, so ids[0] is "4" and ids[1] and ids[2] are "3" and "2", which
        // leaves "1".
        var ids = await trash.LatestIdsAsync("task", 4);

        await trash.DeleteForeverAsync(ids[0]);
        await trash.DeleteForeverAsync([ids[1], ids[2]]);
        using (var db = h.FreshDb())
            Assert.Equal(["1", "لغيره"], db.TrashEntries.Select(e => e.Title).Order());

        await trash.EmptyAsync();
        // The other user's entry remains, yet CountAsync gives 0, so the count covers only the
        // signed-in user.
        Assert.Equal(0, await trash.CountAsync());
        using (var db = h.FreshDb())
            Assert.Equal("لغيره", db.TrashEntries.Single().Title);
    }

    [Fact]
    public async Task TheListIsNewestFirstAndDropsEntriesPastThirtyDays()
    {
        using var h = new AppHarness();
        using (var db = h.FreshDb())
        {
            foreach (var (kind, days) in new[] { ("task", -31), ("task", -29), ("note", -1), ("task", 0) })
                db.TrashEntries.Add(new TrashEntry { UserId = h.User.Id, Kind = kind, Title = $"{kind}{days}", DeletedAt = DateTime.Now.AddDays(days) });
            db.SaveChanges();
        }
        // The purge runs at most once an hour in a process, and another test may have run it.
        typeof(TrashService).GetField("_lastPurge", BindingFlags.NonPublic | BindingFlags.Static)!.SetValue(null, DateTime.MinValue);
        var trash = h.Get<TrashService>();

        // Newest first, and the entry from 31 days back is gone.
        Assert.Equal(["task0", "note-1", "task-29"], (await trash.GetAllAsync()).Select(e => e.Title));
        using var check = h.FreshDb();
        // Three rows remain, so the old entry was deleted from the database, not just hidden from
        // the list.
        Assert.Equal(3, check.TrashEntries.Count());
        var taskIds = check.TrashEntries.Where(e => e.Kind == "task").OrderByDescending(e => e.Id).Select(e => e.Id).ToList();
        // Asking for five returns the two task ids that remain, ordered by descending Id.
        Assert.Equal(taskIds, await trash.LatestIdsAsync("task", 5));
    }
}
