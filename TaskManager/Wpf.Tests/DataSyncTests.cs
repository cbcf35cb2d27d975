/*
 * Tests that run DataSyncEngine.SyncNowAsync passes for a user signed up with ServerFixture.
 * Server rows are checked through a DataSyncClient and the user's token, and local rows through
 * FreshDb. The tests cover pushing new rows, sending deletes through SyncDeleteOutbox, pulling
 * another device's changes (a file's content on a later pass), a folder deleted together with its
 * note and then restored, and subtask changes with a restore.
 */
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>
/// DataSyncEngine passes for a user signed up on the stand-in; "another device" is a second sign-in
/// of the same account with a DataSyncClient of its own.
/// </summary>
[Collection("Server")]
public class DataSyncTests
{
    [Fact]
    public async Task APassPushesNewRowsAndCarriesADelete()
    {
        using var app = new AppHarness(userName: null);
        // This SignUpAsync overload is given only a name.
        var token = (await ServerFixture.SignUpAsync(app, "ندى")).ServerAccessToken;
        var project = new Project { Name = "الموقع" };
        await app.Get<ProjectService>().AddAsync(project);
        var tasks = app.Get<TaskService>();
        var kept = await tasks.AddAsync(new TaskItem { Title = "تصميم", ProjectId = project.Id, Priority = TaskPriority.High });
        var deleted = await tasks.AddAsync(new TaskItem { Title = "مسودة" });
        var engine = app.Get<DataSyncEngine>();

        // The pass sends the new project and both tasks.
        await engine.SyncNowAsync();

        var client = new DataSyncClient();
        var remote = await client.ListAsync<TaskSyncDto>("tasks", token);
        Assert.Equal(2, remote.Count);
        // Server rows carry the local SyncUid as their Id, and ProjectId points at the project's
        // SyncUid rather than its local key.
        var pushed = remote.Single(t => t.Id == kept.SyncUid);
        Assert.Equal(("تصميم", project.SyncUid, (int)TaskPriority.High), (pushed.Title, pushed.ProjectId, pushed.Priority));
        Assert.Equal("الموقع", (await client.ListAsync<ProjectSyncDto>("projects", token)).Single(p => p.Id == project.SyncUid).Name);
        using (var db = app.FreshDb())
            Assert.All(db.Tasks, t => Assert.True(t.SyncEverSynced && !t.SyncDirty));

        // The delete queues the task's SyncUid, and the next pass sends it.
        await tasks.DeleteAsync(deleted.Id);
        await engine.SyncNowAsync();

        Assert.Equal(kept.SyncUid, (await client.ListAsync<TaskSyncDto>("tasks", token)).Single().Id);
        using (var db = app.FreshDb())
            Assert.Empty(db.SyncDeleteOutbox);
    }

    [Fact]
    public async Task APassPullsWhatAnotherDeviceChanged()
    {
        using var app = new AppHarness(userName: null);
        var user = await ServerFixture.SignUpAsync(app, "ندى", "secret-123");
        var project = new Project { Name = "قديم", Color = "#10B981" };
        await app.Get<ProjectService>().AddAsync(project);
        var task = await app.Get<TaskService>().AddAsync(new TaskItem { Title = "مسودة" });
        var engine = app.Get<DataSyncEngine>();
        await engine.SyncNowAsync();

        // A separate login supplies the other device's token, the third element of the tuple.
        var (_, _, token, _) = await new ServerAuthClient().LoginAsync(user.Email, "secret-123");
        var device = new DataSyncClient();
        // The update DTO sets no Color, and the pulled project is still expected to keep its
        // color.
        await device.UpdateAsync("projects", project.SyncUid, new ProjectSyncDto { Name = "جديد", Description = "من جهاز آخر" }, token);
        var folderUid = Guid.NewGuid().ToString();
        await device.InsertAsync("folders", new FolderSyncDto { Id = folderUid, Name = "وثائق", IsFavorite = true }, token);
        await device.UpdateAsync("tasks", task.SyncUid, new TaskSyncDto { Title = "نهائي", Status = (int)TaskState.InProgress }, token);
        // The file's row comes before its content, so its first download fails and a later pass fetches it.
        var fileUid = Guid.NewGuid().ToString();
        await device.InsertAsync("folder-files", new FolderFileSyncDto { Id = fileUid, Name = "خطة.txt", ContentUploaded = true }, token);
        // This pass takes the file row before its content exists on the server.
        await engine.SyncNowAsync();
        var content = Path.Combine(TestEnvironment.Root, Guid.NewGuid().ToString("N"));
        File.WriteAllText(content, "محتوى");
        await device.UploadFileContentAsync("folder-files", fileUid, content, token);
        // The second pass finds the uploaded content and stores it locally.
        await engine.SyncNowAsync();

        using var db = app.FreshDb();
        var pulled = db.Projects.Single();
        Assert.Equal(("جديد", "من جهاز آخر", "#10B981"), (pulled.Name, pulled.Description, pulled.Color));
        Assert.False(pulled.SyncDirty);
        var folder = db.Folders.Single(f => f.SyncUid == folderUid);
        Assert.Equal(("وثائق", true), (folder.Name, folder.IsFavorite));
        var pulledTask = db.Tasks.Single();
        Assert.Equal(("نهائي", TaskState.InProgress), (pulledTask.Title, pulledTask.Status));
        // FileStore.PathOf maps the pulled file row to where its content lives on this device.
        Assert.Equal("محتوى", File.ReadAllText(FileStore.PathOf(db.FolderFiles.Single(f => f.SyncUid == fileUid))));
    }
    [Fact]
    public async Task AFolderDeletedWithItsNoteStaysDeletedAndARestoreSyncsItBack()
    {
        using var app = new AppHarness(userName: null);
        var token = (await ServerFixture.SignUpAsync(app, "ندى")).ServerAccessToken;
        var folder = await app.Get<FolderService>().AddAsync("وثائق");
        var note = await app.Get<StickyNoteService>().AddAsync("#FDE68A", 0, 0, "ملاحظة", folder.Id);
        var engine = app.Get<DataSyncEngine>();
        var client = new DataSyncClient();
        await engine.SyncNowAsync();
        // Scopes of their own, as later screens: they read the note as the last pass left it.
        async Task Do<T>(Func<T, Task> job) where T : notnull
        {
            using var scope = app.Services.CreateScope();
            await job(scope.ServiceProvider.GetRequiredService<T>());
        }
        // RestoreAsync is expected to return null for the only trash entry.
        Task Restore() => Do<TrashService>(async t => Assert.Null(await t.RestoreAsync((await t.GetAllAsync()).Single().Id)));

        // Deleting the folder also removes the note inside it.
        await Do<FolderService>(f => f.DeleteAsync(folder.Id));
        await engine.SyncNowAsync();
        // The server must hold no note after this pass.
        Assert.Empty(await client.ListAsync<StickyNoteSyncDto>("sticky-notes", token));
        using (var db = app.FreshDb())
            Assert.Empty(db.StickyNotes);

        await Restore();
        await engine.SyncNowAsync();
        await Do<FolderService>(f => f.DeleteAsync(folder.Id));
        // Deleting again and restoring again before a pass must still leave the note present.
        await Restore();
        await engine.SyncNowAsync();

        // The note comes back on the server under its original SyncUid.
        Assert.Equal(note.SyncUid, (await client.ListAsync<StickyNoteSyncDto>("sticky-notes", token)).Single().Id);
        using (var db = app.FreshDb())
            Assert.Equal(folder.Id, db.StickyNotes.Single().FolderId);
    }
    [Fact]
    public async Task SubTaskChangesOfASyncedTaskAndASubTaskRestoreReachTheServer()
    {
        using var app = new AppHarness(userName: null);
        var token = (await ServerFixture.SignUpAsync(app, "ندى")).ServerAccessToken;
        var tasks = app.Get<TaskService>();
        var task = await tasks.AddAsync(new TaskItem { Title = "سفر", SubTasks = { new SubTask { Title = "تذاكر" } } });
        var engine = app.Get<DataSyncEngine>();
        var client = new DataSyncClient();
        // This runs a pass, then lists the task's server subtasks sorted by title, marking
        // completed ones with "+".
        async Task<string> RemoteSubTasks()
        {
            await engine.SyncNowAsync();
            var remote = (await client.ListAsync<TaskSyncDto>("tasks", token)).Single().SubTasks!;
            return string.Join(",", remote.OrderBy(s => s.Title).Select(s => s.Title + (s.IsCompleted ? "+" : "")));
        }
        // The first pass syncs the task, so each change below applies to a task the server already
        // has.
        await engine.SyncNowAsync();

        await tasks.AddSubTaskAsync(task.Id, "حقيبة");
        Assert.Equal("تذاكر,حقيبة", await RemoteSubTasks());
        var tickets = task.SubTasks.Single(s => s.Title == "تذاكر");
        await tasks.SetSubTaskCompletedAsync(tickets.Id, true);
        Assert.Equal("تذاكر+,حقيبة", await RemoteSubTasks());
        await tasks.DeleteSubTaskAsync(tickets.Id);
        Assert.Equal("حقيبة", await RemoteSubTasks());

        var trash = app.Get<TrashService>();
        // Restoring the deleted subtask from the trash brings it back, completed state included,
        // and sends it to the server.
        Assert.Null(await trash.RestoreAsync((await trash.GetAllAsync()).Single().Id));
        Assert.Equal("تذاكر+,حقيبة", await RemoteSubTasks());
    }
}
