/*
 * Tests of FolderService on folders that may be linked to directories under the test root, checked
 * through FreshDb and the file system. They cover adding into the default container or into a
 * linked parent, renaming and moving a linked folder's directory with its contents, tagging and
 * favouriting, adding and editing containers, building paths level by level with EnsurePathAsync,
 * and deletion that goes to the trash but is refused while a linked folder is inside.
 */
using TaskManager.Data;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>The folder screen's jobs through FolderService, on disk-linked folders under the test root.</summary>
public class FolderServiceTests
{
    [Fact]
    public async Task NewFoldersGoIntoTheDefaultContainerAndMakeTheirDirectoryInALinkedParent()
    {
        using var h = new AppHarness();
        var service = h.Get<FolderService>();
        // LinkedFolderAsync gives a folder tied to a directory under the test root.
        var parent = await h.LinkedFolderAsync();

        // A blank color falls back to the default, and with no parent the folder goes into the
        // default container with no directory.
        var loose = await service.AddAsync("عام", color: " ");
        // The raw name keeps its "/" and trailing ". ". Only the directory name is cleaned, to the
        // underscore form asserted below.
        var inside = await service.AddAsync("تقارير/2026. ", parent.Id, "#EF4444");

        using var db = h.FreshDb();
        var container = db.Folders.Single(f => f.IsContainer);
        Assert.Equal(("ملفاتي", container.Id, "#FFC83D", null), (container.Name, loose.ParentId, loose.Color, loose.LinkedPath));
        var saved = db.Folders.Single(f => f.Id == inside.Id);
        Assert.Equal((parent.Id, "#EF4444"), (saved.ParentId, saved.Color));
        Assert.Equal(Path.Combine(parent.LinkedPath!, "تقارير_2026"), saved.LinkedPath);
        Assert.True(Directory.Exists(saved.LinkedPath));
        // DisplayPath joins the container, the linked parent and the raw name with " / ".
        Assert.Equal("ملفاتي / أعمال / تقارير/2026. ", (await service.GetAllAsync()).Single(f => f.Id == inside.Id).DisplayPath);
    }

    [Fact]
    public async Task RenamingALinkedFolderMovesItsDirectoryAndWhatIsInside()
    {
        using var h = new AppHarness();
        var service = h.Get<FolderService>();
        var parent = await h.LinkedFolderAsync();
        var folder = await service.AddAsync("قديم", parent.Id);
        // A child of a linked folder gets its own directory inside the parent's directory.
        var child = await service.AddAsync("فرعي", folder.Id);
        File.WriteAllText(Path.Combine(child.LinkedPath!, "ملف.txt"), "نص");
        using (var db = h.FreshDb())
        {
            db.FolderFiles.Add(new FolderFile { UserId = h.User.Id, FolderId = child.Id, Name = "ملف.txt", LinkedPath = Path.Combine(child.LinkedPath!, "ملف.txt") });
            db.SaveChanges();
        }

        // The rename moves the directory on disk and updates the stored paths of the subtree and
        // of its file row.
        await service.UpdateAsync(folder.Id, "جديد", "#22C55E");

        var moved = Path.Combine(parent.LinkedPath!, "جديد");
        Assert.False(Directory.Exists(Path.Combine(parent.LinkedPath!, "قديم")));
        using var check = h.FreshDb();
        var renamed = check.Folders.Find(folder.Id)!;
        Assert.Equal(("جديد", "#22C55E", moved), (renamed.Name, renamed.Color, renamed.LinkedPath));
        Assert.Equal(Path.Combine(moved, "فرعي"), check.Folders.Find(child.Id)!.LinkedPath);
        // Reading through the updated path shows the file moved along with the directory.
        Assert.Equal("نص", File.ReadAllText(check.FolderFiles.Single().LinkedPath!));
    }

    [Fact]
    public async Task MoveTakesTheFolderAndItsSubtreeUnderAnotherParent()
    {
        using var h = new AppHarness();
        var service = h.Get<FolderService>();
        var target = await service.AddAsync("هدف");
        var folder = await service.AddAsync("متنقل");
        var child = await service.AddAsync("فرعي", folder.Id);

        // Moving a folder carries its child along: the child's ParentId stays the moved folder.
        Assert.True(await service.MoveAsync(folder.Id, target.Id));
        using (var db = h.FreshDb())
            Assert.Equal((target.Id, folder.Id), (db.Folders.Find(folder.Id)!.ParentId, db.Folders.Find(child.Id)!.ParentId));

        // No parent means the default container.
        Assert.True(await service.MoveAsync(folder.Id, null));
        using (var db = h.FreshDb())
            Assert.Equal(target.ParentId, db.Folders.Find(folder.Id)!.ParentId);
    }

    [Fact]
    public async Task TagAndFavouriteTouchOnlyTheFoldersGiven()
    {
        using var h = new AppHarness();
        var service = h.Get<FolderService>();
        // The three adds run left to right, so ordering by Id gives the names in order.
        var (a, b, c) = (await service.AddAsync("أ"), await service.AddAsync("ب"), await service.AddAsync("ج"));

        await service.SetTagAsync([a.Id, b.Id], "#EF4444");
        await service.SetFavoriteAsync([b.Id, c.Id], true);
        // Unsetting only c leaves b a favourite, and c keeps no tag because it never had one.
        await service.SetFavoriteAsync([c.Id], false);

        using var db = h.FreshDb();
        Assert.Equal([("أ", "#EF4444", false), ("ب", "#EF4444", true), ("ج", null, false)],
            db.Folders.Where(f => !f.IsContainer).OrderBy(f => f.Id).AsEnumerable().Select(f => (f.Name, f.TagColor, f.IsFavorite)));
    }

    [Fact]
    public async Task ContainersAreAddedAndEdited()
    {
        using var h = new AppHarness();
        var service = h.Get<FolderService>();
        // An empty color and a blank icon fall back to "#FFC83D" and "Harddisk".
        var container = await service.AddContainerAsync("عمل", "", " ");
        var folder = await service.AddAsync("مجلد");
        Assert.Equal(("#FFC83D", "Harddisk"), (container.Color, container.IconKind));

        await service.UpdateContainerAsync(container.Id, "عمل 2", "#3B82F6", "Briefcase");
        // A folder is not a container, so this changes nothing.
        await service.UpdateContainerAsync(folder.Id, "ليس حاوية", "#000000", "X");

        using var db = h.FreshDb();
        var saved = db.Folders.Find(container.Id)!;
        // A container keeps IsContainer set and has no parent.
        Assert.Equal((true, null, "عمل 2", "#3B82F6", "Briefcase"), (saved.IsContainer, saved.ParentId, saved.Name, saved.Color, saved.IconKind));
        Assert.Equal("مجلد", db.Folders.Find(folder.Id)!.Name);
    }

    [Fact]
    public async Task EnsurePathReusesTheLevelsThatExist()
    {
        using var h = new AppHarness();
        var service = h.Get<FolderService>();

        // Segments are trimmed and empty ones skipped, so this creates two levels.
        var (week5, created5) = await service.EnsurePathAsync(["2026", " أسبوع 5 ", ""], null, "#A855F7");
        // The existing "2026" level is reused, and only the week-6 folder is created.
        var (week6, created6) = await service.EnsurePathAsync(["2026", "أسبوع 6"], null, "#A855F7");

        Assert.Equal(["2026", "أسبوع 5"], created5.Select(f => f.Name));
        Assert.Equal([week6.Id], created6.Select(f => f.Id));
        Assert.Equal(week5.ParentId, week6.ParentId);
        using var db = h.FreshDb();
        Assert.Single(db.Folders, f => f.Name == "2026");
        // A path that exists already returns its leaf without creating anything.
        Assert.Equal(week5.Id, (await service.EnsurePathAsync(["2026", "أسبوع 5"], null, null)).Leaf.Id);
        // A path with nothing but blank segments throws ArgumentException.
        await Assert.ThrowsAsync<ArgumentException>(() => service.EnsurePathAsync([" "], null, null));
    }

    [Fact]
    public async Task DeleteTakesTheContentsToTheTrashUnlessSomethingInsideIsLinked()
    {
        using var h = new AppHarness();
        var service = h.Get<FolderService>();
        var folder = await service.AddAsync("للحذف");
        var child = await service.AddAsync("فرعي", folder.Id);
        var task = await h.Get<TaskService>().AddAsync(new TaskItem { Title = "مهمة", FolderId = child.Id });
        var note = await h.Get<StickyNoteService>().AddAsync("#FDE68A", 0, 0, folderId: folder.Id);
        h.Get<AppDbContext>().FolderFiles.Add(new FolderFile { UserId = h.User.Id, FolderId = child.Id, Name = "ملف" });
        var linked = await h.LinkedFolderAsync();
        await service.MoveAsync(linked.Id, folder.Id);

        // Deletion is refused while a linked folder sits in the subtree.
        await Assert.ThrowsAsync<InvalidOperationException>(() => service.DeleteAsync(folder.Id));
        await service.MoveAsync(linked.Id, null);
        // With the linked folder moved out, the delete goes ahead.
        await service.DeleteAsync(folder.Id);

        using var db = h.FreshDb();
        Assert.Equal(linked.Id, db.Folders.Single(f => !f.IsContainer).Id);
        Assert.Empty(db.Tasks);
        Assert.Empty(db.StickyNotes);
        // The file row is marked deleted rather than removed.
        Assert.NotNull(db.FolderFiles.Single().DeletedAt);
        // The whole subtree makes a single trash entry, named after the top folder.
        Assert.Equal(("folder", "للحذف"), (db.TrashEntries.Single().Kind, db.TrashEntries.Single().Title));
        // The outbox holds the SyncUids of both folders, the task and the note, in any order, and
        // none for the file.
        Assert.Equal(new[] { folder.SyncUid, child.SyncUid, task.SyncUid, note.SyncUid }.Order(), db.SyncDeleteOutbox.Select(o => o.SyncUid).AsEnumerable().Order());
    }
}
