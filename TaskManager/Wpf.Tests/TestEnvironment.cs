using System.Runtime.CompilerServices;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Data;
using TaskManager.Models;
using TaskManager.Services;

// AppDbContext.DatabasePath and the settings folder are process-wide, so tests run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace TaskManager.Wpf.Tests;

/// <summary>
/// Before any service reads its settings path, points the app's data folders at a temporary folder,
/// so that no test touches the real ones.
/// </summary>
internal static class TestEnvironment
{
    public static readonly string Root = Path.Combine(Path.GetTempPath(), "taskmanager-tests-" + Guid.NewGuid().ToString("N"));

    /// <summary>A loopback address nothing listens on: the server setting outside ServerFixture, so no test reaches the clients' constants.</summary>
    public const string ClosedServer = "http://127.0.0.1:1";

    [ModuleInitializer]
    internal static void Initialize()
    {
        // GetFolderPath gives "" for a folder that doesn't exist, so both are made first.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateDirectory(Path.Combine(Root, "config")).FullName);
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Directory.CreateDirectory(Path.Combine(Root, "data")).FullName);
        AppDbContext.DatabasePath = Path.Combine(Root, "start.db");
        Environment.SetEnvironmentVariable(ServerAddress.Variable, ClosedServer);
    }
}

/// <summary>
/// The app's services on a database of their own, joined as App joins them (AddTaskManagerServices),
/// with a user signed in.
/// </summary>
internal sealed class AppHarness : IDisposable
{
    public ServiceProvider Services { get; }
    public IServiceScope Scope { get; }
    public UserSession Session => Services.GetRequiredService<UserSession>();
    public User User { get; }

    public AppHarness(string? userName = "سارة")
    {
        AppDbContext.DatabasePath = Path.Combine(TestEnvironment.Root, Guid.NewGuid().ToString("N") + ".db");
        Services = new ServiceCollection().AddTaskManagerServices().BuildServiceProvider();

        using (var scope = Services.CreateScope())
        {
            var db = scope.ServiceProvider.GetRequiredService<AppDbContext>();
            db.Database.EnsureCreated();
            db.ApplyManualSchemaPatches();
        }

        Scope = Services.CreateScope();
        User = new User { Name = userName ?? "", Email = Guid.NewGuid().ToString("N") + "@example.com" };
        if (userName != null)
        {
            Get<AppDbContext>().Users.Add(User);
            Get<AppDbContext>().SaveChanges();
            Session.SignIn(User);
        }
    }

    public T Get<T>() where T : notnull => Scope.ServiceProvider.GetRequiredService<T>();

    /// <summary>A folder in the default container linked to a new directory under the test root.</summary>
    public async Task<Folder> LinkedFolderAsync(string name = "أعمال")
    {
        var folder = await Get<FolderService>().AddAsync(name);
        folder.LinkedPath = Directory.CreateDirectory(
            Path.Combine(TestEnvironment.Root, "disk-" + Guid.NewGuid().ToString("N"), name)).FullName;
        await Get<AppDbContext>().SaveChangesAsync();
        return folder;
    }

    /// <summary>A context of its own, to read what the services saved.</summary>
    public AppDbContext FreshDb() => new();

    public void Dispose()
    {
        Scope.Dispose();
        Services.Dispose();
    }
}
