/*
 * Exercises TaskService and ProjectService on a harness database, then checks the outcome in a
 * separate context from FreshDb. Covered are marker files written into a linked folder and renamed
 * or removed on edit, recurring tasks that spawn the next one on completion, status and completion
 * kept together, subtasks, content entries and summaries, reminders with snooze, and deletes that
 * move rows to the trash. Deletes also record a sync outbox entry, or unlink a project's tasks and
 * notes.
 */
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>The task list's and the task page's jobs through TaskService, and the projects page's through ProjectService.</summary>
public class TaskServiceTests
{
    [Fact]
    public async Task AddSavesTheSubtasksAndWritesAMarkerIntoALinkedFolder()
    {
        using var h = new AppHarness();
        // The folder gets a real directory, so the services have somewhere to write marker files.
        var folder = await h.LinkedFolderAsync();

        // The slash in the title can't go into a file name, which the marker path below checks.
        var task = await h.Get<TaskService>().AddAsync(new TaskItem
        {
            Title = "تقرير/الربع", FolderId = folder.Id, SubTasks = [new() { Title = "جمع" }, new() { Title = "كتابة" }]
        });

        using var db = h.FreshDb();
        var saved = db.Tasks.Include(t => t.SubTasks).Single();
        Assert.Equal(h.User.Id, saved.UserId);
        Assert.Equal(["جمع", "كتابة"], saved.SubTasks.Select(s => s.Title).Order());
        // The marker is named after the title with the slash turned into an underscore, plus the
        // .tmge extension.
        Assert.Equal(Path.Combine(folder.LinkedPath!, "تقرير_الربع.tmge"), saved.LinkedFilePath);
        // The marker holds only the task id as JSON, so it can point back to the task.
        Assert.Equal($"{{\"TaskId\":{task.Id}}}", File.ReadAllText(saved.LinkedFilePath!));
    }

    [Fact]
    public async Task EditRenamesTheMarkerAndMovingOutOfTheLinkedFolderRemovesIt()
    {
        using var h = new AppHarness();
        var folder = await h.LinkedFolderAsync();
        var service = h.Get<TaskService>();
        var task = await service.AddAsync(new TaskItem { Title = "قديم", FolderId = folder.Id });
        // The path is kept before the edit, to check that the old marker is gone afterwards.
        var oldMarker = task.LinkedFilePath!;

        task.Title = "جديد";
        task.Description = "وصف";
        await service.UpdateAsync(task);
        // A new title replaces the marker: the old file is removed and one named after the new
        // title is written.
        Assert.False(File.Exists(oldMarker));
        Assert.True(File.Exists(Path.Combine(folder.LinkedPath!, "جديد.tmge")));

        task.FolderId = null;
        await service.UpdateAsync(task);

        using var db = h.FreshDb();
        var saved = db.Tasks.Single();
        // Clearing FolderId deletes the marker and clears LinkedFilePath, while the other edits
        // stay saved.
        Assert.Equal(("جديد", "وصف", null), (saved.Title, saved.Description, saved.LinkedFilePath));
        Assert.Empty(Directory.GetFiles(folder.LinkedPath!));
    }

    [Fact]
    public async Task CompletingARecurringTaskAddsTheNextWithItsReminderMoved()
    {
        using var h = new AppHarness();
        var service = h.Get<TaskService>();
        // The due date is the 31st, so the monthly case must move to a month without a 31st.
        var due = new DateTime(2027, 1, 31, 10, 0, 0);
        // Each recurrence is paired with the next due date: a day on, a week on, or the 28th of
        // the following month for monthly.
        foreach (var (recurrence, next) in new[]
                 {
                     (RecurrenceType.Daily, due.AddDays(1)), (RecurrenceType.Weekly, due.AddDays(7)),
                     (RecurrenceType.Monthly, new DateTime(2027, 2, 28, 10, 0, 0))
                 })
        {
            // ReminderFired starts true, to show the next task gets it reset.
            var task = await service.AddAsync(new TaskItem
            {
                Title = recurrence.ToString(), DueDate = due, ReminderAt = due.AddHours(-2), Recurrence = recurrence,
                Priority = TaskPriority.High, ReminderFired = true
            });

            // SetCompletedAsync returns the newly made next task, or null when none is made.
            var created = await service.SetCompletedAsync(task.Id, true);

            // The reminder keeps its two-hour lead on the new due date, and the recurrence carries
            // over.
            Assert.Equal((next, next.AddHours(-2), recurrence), (created!.DueDate, created.ReminderAt, created.Recurrence));
            Assert.Equal((TaskPriority.High, false, false), (created.Priority, created.IsCompleted, created.ReminderFired));
            // Marking it undone again makes no further task.
            Assert.Null(await service.SetCompletedAsync(task.Id, false));
            // The same task is completed a second time before the next recurrence runs.
            await service.SetCompletedAsync(task.Id, true);
        }
        // A task without recurrence gets no next task on completion.
        var once = await service.AddAsync(new TaskItem { Title = "مرة", DueDate = due });
        Assert.Null(await service.SetCompletedAsync(once.Id, true));

        using var db = h.FreshDb();
        // The three recurring tasks and the one-off task are the four completed ones, each with
        // Status in step.
        Assert.Equal(4, db.Tasks.Count(t => t.IsCompleted && t.Status == TaskState.Completed));
        // Completing the same task twice made two next tasks for each recurrence.
        Assert.Equal(6, db.Tasks.Count(t => !t.IsCompleted));
    }

    [Fact]
    public async Task StatusKeepsCompletionInStep()
    {
        using var h = new AppHarness();
        var service = h.Get<TaskService>();
        var task = await service.AddAsync(new TaskItem { Title = "حالة" });

        // Setting the Completed status also sets IsCompleted.
        await service.SetStatusAsync(task.Id, TaskState.Completed);
        using (var db = h.FreshDb())
            Assert.True(db.Tasks.Single().IsCompleted);

        // Moving back to InProgress clears IsCompleted again.
        await service.SetStatusAsync(task.Id, TaskState.InProgress);
        using (var db = h.FreshDb())
            Assert.Equal((TaskState.InProgress, false), (db.Tasks.Single().Status, db.Tasks.Single().IsCompleted));
    }

    [Fact]
    public async Task SubtasksAreAddedTickedAndDeletedToTheTrash()
    {
        using var h = new AppHarness();
        var service = h.Get<TaskService>();
        var task = await service.AddAsync(new TaskItem { Title = "أم" });
        await service.AddSubTaskAsync(task.Id, "أولى");
        await service.AddSubTaskAsync(task.Id, "ثانية");
        // AddSubTaskAsync fills the SubTasks list of the same tracked task object, so the ids can
        // be read from it.
        var (first, second) = (task.SubTasks[0].Id, task.SubTasks[1].Id);

        // As after a sync pass.
        task.SyncDirty = false;
        // The harness scope's context tracks the task, so this save writes SyncDirty false to the
        // database.
        await h.Get<AppDbContext>().SaveChangesAsync();

        await service.SetSubTaskCompletedAsync(first, true);
        await service.DeleteSubTaskAsync(second);

        using var check = h.FreshDb();
        var saved = check.Tasks.Include(t => t.SubTasks).Single();
        // Ticking or deleting a subtask marks the parent task dirty again for the next sync.
        Assert.True(saved.SyncDirty);
        Assert.Equal(("أولى", true), (saved.SubTasks.Single().Title, saved.SubTasks.Single().IsCompleted));
        // The ticked subtask stays, and the deleted one becomes a trash entry of kind "subtask".
        Assert.Equal(("subtask", "ثانية"), (check.TrashEntries.Single().Kind, check.TrashEntries.Single().Title));
    }

    [Fact]
    public async Task TheSummaryIsTrimmedAndEntriesAreReadInTheirOrder()
    {
        using var h = new AppHarness();
        var service = h.Get<TaskService>();
        var task = await service.AddAsync(new TaskItem { Title = "محادثة" });
        using (var db = h.FreshDb())
        {
            // Entries are added newest first, plus one belonging to another task.
            db.TaskContentEntries.AddRange(
                new TaskContentEntry { TaskId = task.Id, AuthorName = "ب", CreatedAt = DateTime.Now },
                new TaskContentEntry { TaskId = task.Id, AuthorName = "أ", CreatedAt = DateTime.Now.AddMinutes(-5) },
                new TaskContentEntry { TaskId = task.Id + 1, AuthorName = "غيرها" });
            db.SaveChanges();
        }

        // Entries come back oldest first by CreatedAt, and the other task's entry is left out.
        Assert.Equal(["أ", "ب"], (await service.GetContentEntriesAsync(task.Id)).Select(e => e.AuthorName));

        // The summary is stored trimmed, together with the flag given.
        await service.SetContentSummaryAsync(task.Id, "  ملخص قصير  ", false);
        using (var db = h.FreshDb())
            Assert.Equal(("ملخص قصير", false), (db.Tasks.Single().ContentSummary, db.Tasks.Single().UseChatContentForSummary));

        // A whitespace-only summary is stored as null, while the flag is still saved.
        await service.SetContentSummaryAsync(task.Id, "   ", true);
        using (var db = h.FreshDb())
            Assert.Equal((null, true), (db.Tasks.Single().ContentSummary, db.Tasks.Single().UseChatContentForSummary));
    }

    [Fact]
    public async Task DueRemindersFireOnceAndASnoozeBringsThemBack()
    {
        using var h = new AppHarness();
        var service = h.Get<TaskService>();
        // One now is used for all three reminders, so the one-minute gap decides which are due.
        var now = DateTime.Now;
        var due = await service.AddAsync(new TaskItem { Title = "حان", ReminderAt = now.AddMinutes(-1) });
        await service.AddAsync(new TaskItem { Title = "لاحقًا", ReminderAt = now.AddHours(1) });
        await service.AddAsync(new TaskItem { Title = "منجزة", ReminderAt = now.AddMinutes(-1), IsCompleted = true });

        // Only the overdue, unfinished task is due. The future one and the completed one are not.
        Assert.Equal([due.Id], (await service.GetDueRemindersAsync(now)).Select(t => t.Id));

        await service.MarkReminderFiredAsync(due.Id);
        // Once marked fired, the same reminder isn't returned again.
        Assert.Empty(await service.GetDueRemindersAsync(now));

        // The snooze counts ten minutes from the time of the call, so nine minutes on it isn't due
        // and eleven minutes on it is.
        await service.SnoozeReminderAsync(due.Id, 10);
        Assert.Empty(await service.GetDueRemindersAsync(DateTime.Now.AddMinutes(9)));
        Assert.Equal([due.Id], (await service.GetDueRemindersAsync(DateTime.Now.AddMinutes(11))).Select(t => t.Id));
    }

    [Fact]
    public async Task DeleteMovesTheTaskToTheTrashAndRemovesItsMarker()
    {
        using var h = new AppHarness();
        var folder = await h.LinkedFolderAsync();
        var service = h.Get<TaskService>();
        var task = await service.AddAsync(new TaskItem { Title = "للحذف", FolderId = folder.Id, SubTasks = [new() { Title = "فرعية" }] });

        await service.DeleteAsync(task.Id);

        // The marker file in the linked folder is removed with the task.
        Assert.False(File.Exists(task.LinkedFilePath));
        using var db = h.FreshDb();
        Assert.Empty(db.Tasks);
        // The task's subtasks are deleted along with it.
        Assert.Empty(db.SubTasks);
        var entry = db.TrashEntries.Single();
        Assert.Equal(("task", "للحذف"), (entry.Kind, entry.Title));
        // The trash payload is JSON that carries the subtasks too.
        Assert.Contains("\"SubTasks\":[{", entry.Payload);
        // An outbox row with the task's SyncUid records the delete for sync.
        Assert.Equal(("task", task.SyncUid), (db.SyncDeleteOutbox.Single().EntityType, db.SyncDeleteOutbox.Single().SyncUid));
    }

    [Fact]
    public async Task ProjectsAreAddedAndEdited()
    {
        using var h = new AppHarness();
        var service = h.Get<ProjectService>();
        // The color given on add has to come back unchanged after the later edit.
        await service.AddAsync(new Project { Name = "موقع", Color = "#10B981" });

        var project = (await service.GetAllAsync()).Single();
        project.Name = "موقع جديد";
        project.Deadline = new DateTime(2027, 3, 1);
        await service.UpdateAsync(project);

        using var db = h.FreshDb();
        var saved = db.Projects.Single();
        // UserId was filled from the signed-in session, and the color survived the update.
        Assert.Equal((h.User.Id, "موقع جديد", new DateTime(2027, 3, 1), "#10B981"), (saved.UserId, saved.Name, saved.Deadline, saved.Color));
    }

    [Fact]
    public async Task DeletingAProjectUnlinksItsTasksAndNotes()
    {
        using var h = new AppHarness();
        var project = new Project { Name = "مشروع" };
        await h.Get<ProjectService>().AddAsync(project);
        await h.Get<TaskService>().AddAsync(new TaskItem { Title = "مهمة", ProjectId = project.Id });
        var note = await h.Get<StickyNoteService>().AddAsync("#FDE68A", 0, 0);
        note.ProjectId = project.Id;
        await h.Get<StickyNoteService>().UpdateAsync(note);

        // The project is deleted while a task and a note still point to it.
        await h.Get<ProjectService>().DeleteAsync(project.Id);
        // A task saved into the project from a list read before the delete fails, and nothing of it is kept.
        await Assert.ThrowsAsync<DbUpdateException>(() => h.Get<TaskService>().AddAsync(new TaskItem { Title = "متأخرة", ProjectId = project.Id }));

        using var db = h.FreshDb();
        Assert.Empty(db.Projects);
        // The task and the note remain, with their ProjectId cleared instead of being deleted.
        Assert.Null(db.Tasks.Single().ProjectId);
        Assert.Null(db.StickyNotes.Single().ProjectId);
        // The deleted project goes to the trash under kind "project" with its name as title.
        Assert.Equal(("project", "مشروع"), (db.TrashEntries.Single().Kind, db.TrashEntries.Single().Title));
    }
}
