using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>
/// The pages' services share one context (App resolves them from the root provider, as h.Get does here), and
/// the task list clears and refills it on every load: edits of objects a page read before that still save.
/// </summary>
public class SharedContextTests
{
    /// <summary>The task list's load on the shared context: its tracker cleared, newer copies of the rows read.</summary>
    private static async Task TaskListLoadAsync(AppHarness h)
    {
        h.Get<TaskService>().RefreshTrackedData();
        await h.Get<ProjectService>().GetAllAsync();
        await h.Get<FolderService>().GetAllAsync();
        await h.Get<TaskService>().GetAllAsync();
    }

    [Fact]
    public async Task AProjectEditedAfterATaskListLoadIsSaved()
    {
        using var h = new AppHarness();
        var project = new Project { Name = "قديم" };
        await h.Get<ProjectService>().AddAsync(project);
        await h.Get<TaskService>().AddAsync(new TaskItem { Title = "مهمة", ProjectId = project.Id });
        await TaskListLoadAsync(h);

        project.Name = "جديد";
        await h.Get<ProjectService>().UpdateAsync(project);

        using var db = h.FreshDb();
        Assert.Equal("جديد", db.Projects.Single().Name);
    }

    [Fact]
    public async Task TheProfileAndEmailAreSavedAfterATaskListLoad()
    {
        using var h = new AppHarness();
        await TaskListLoadAsync(h);

        var auth = h.Get<AuthService>();
        Assert.True((await auth.ChangeEmailAsync(h.User, "Layla@Example.com")).Success);
        await auth.UpdateProfileAsync(h.User, " ليلى ", null);

        using var db = h.FreshDb();
        Assert.Equal(("ليلى", "layla@example.com"), (db.Users.Single().Name, db.Users.Single().Email));
    }

    [Fact]
    public async Task ANoteInAFolderIsReorderedOnTheTaskList()
    {
        using var h = new AppHarness();
        var folder = await h.Get<FolderService>().AddAsync("أعمال");
        using (var scope = h.Services.CreateScope())
            await scope.ServiceProvider.GetRequiredService<StickyNoteService>().AddAsync("#FDE68A", 0, 0, folderId: folder.Id);
        // The shell's note list, read in a scope of its own.
        StickyNote note;
        using (var scope = h.Services.CreateScope())
            note = (await scope.ServiceProvider.GetRequiredService<StickyNoteService>().GetAllAsync()).Single();
        await TaskListLoadAsync(h);

        note.SortOrder = 3;
        await h.Get<StickyNoteService>().UpdateAsync(note);

        using var db = h.FreshDb();
        Assert.Equal(3, db.StickyNotes.Single().SortOrder);
    }

    [Fact]
    public async Task ANoteWindowTakesAProjectWithATaskInTheNotesFolder()
    {
        using var h = new AppHarness();
        var folder = await h.Get<FolderService>().AddAsync("أعمال");
        var project = new Project { Name = "مشروع" };
        await h.Get<ProjectService>().AddAsync(project);
        await h.Get<TaskService>().AddAsync(new TaskItem { Title = "مهمة", ProjectId = project.Id, FolderId = folder.Id });
        await h.Get<StickyNoteService>().AddAsync("#FDE68A", 0, 0, folderId: folder.Id);
        StickyNote note;
        using (var scope = h.Services.CreateScope())
            note = (await scope.ServiceProvider.GetRequiredService<StickyNoteService>().GetAllAsync()).Single();

        // The note window's lists, read in their own scope; a pick saves in another.
        List<Project> projects;
        using (var scope = h.Services.CreateScope())
        {
            projects = await scope.ServiceProvider.GetRequiredService<ProjectService>().GetAllAsync();
            await scope.ServiceProvider.GetRequiredService<FolderService>().GetAllAsync();
        }
        note.Project = projects.Single();
        note.ProjectId = note.Project.Id;
        using (var scope = h.Services.CreateScope())
            await scope.ServiceProvider.GetRequiredService<StickyNoteService>().UpdateAsync(note);

        using var db = h.FreshDb();
        Assert.Equal(project.Id, db.StickyNotes.Single().ProjectId);
    }
}
