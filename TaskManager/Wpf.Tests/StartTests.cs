using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>What App does at start: the database, the task hand-off.</summary>
public class StartTests
{
    /// <summary>App.InitializeDatabase: EnsureCreated, then the schema patches.</summary>
    private static void StartDatabase()
    {
        using var db = new AppDbContext();
        db.Database.EnsureCreated();
        db.ApplyManualSchemaPatches();
    }

    [Fact]
    public void DatabaseStartsOnANewFileAndAgainOnTheSameFile()
    {
        AppDbContext.DatabasePath = Path.Combine(TestEnvironment.Root, "start-" + Guid.NewGuid().ToString("N") + ".db");
        StartDatabase();
        using (var db = new AppDbContext())
        {
            var user = new User { Name = "ليلى", Email = "layla@example.com" };
            db.Users.Add(user);
            db.SaveChanges();
            // A folder outside any container, as older versions left them.
            db.Folders.Add(new Folder { UserId = user.Id, Name = "قديم" });
            db.Tasks.Add(new TaskItem { UserId = user.Id, Title = "مهمة" });
            db.SaveChanges();
        }

        StartDatabase();

        using (var db = new AppDbContext())
        {
            var container = db.Folders.Single(f => f.IsContainer);
            Assert.Equal("ملفاتي", container.Name);
            Assert.Equal(container.Id, db.Folders.Single(f => f.Name == "قديم").ParentId);
            Assert.Equal("مهمة", db.Tasks.Single().Title);
        }
    }

    [Fact]
    public async Task ATaskMarkerIsHandedToTheRunningInstance()
    {
        var received = new TaskCompletionSource<int>();
        TaskOpenPipe.StartListening(id => received.TrySetResult(id));

        var handedOff = false;
        // The listener starts on a pool thread; the second instance retries as a user would.
        for (var attempt = 0; attempt < 20 && !handedOff; attempt++)
            handedOff = TaskOpenPipe.TryHandOffToRunningInstance(42);

        Assert.True(handedOff);
        Assert.Equal(42, await received.Task.WaitAsync(TimeSpan.FromSeconds(5)));
    }
}
