/*
 * Drives three JSON settings stores directly and reads every result back through Load. Each test
 * first deletes its store's file, so the store starts from defaults. The tests cover the PIN lock,
 * renaming and moving kanban columns keyed by task state, and widgets, including a file in an
 * older single-widget shape.
 */
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>The JSON settings stores in the test's config folder: PIN, kanban columns, widgets.</summary>
public class SettingsStoreTests
{
    /// <summary>Removes a store's file, left by an earlier test, and returns its path.</summary>
    private static string Fresh(string fileName)
    {
        // On Unix, .NET takes ApplicationData from XDG_CONFIG_HOME, which TestEnvironment points
        // under the test root.
        var path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskManager", fileName);
        // File.Delete throws when the directory is missing but not when only the file is, hence
        // this order.
        Directory.CreateDirectory(Path.GetDirectoryName(path)!);
        File.Delete(path);
        return path;
    }

    [Fact]
    public void APinIsSetVerifiedAndDisabled()
    {
        Fresh("securityconfig.json");
        var store = new SecuritySettingsService();
        Assert.False(store.VerifyPin("12345678"));

        store.SetPin("12345678");
        // A second instance reads the file, so the flag must have reached disk, not only the first
        // store.
        Assert.True(new SecuritySettingsService().Load().PinLockEnabled);
        Assert.True(store.VerifyPin("12345678"));
        Assert.False(store.VerifyPin("12345679"));

        store.DisablePin();
        Assert.False(store.Load().PinLockEnabled);
        Assert.False(store.VerifyPin("12345678"));
    }

    [Fact]
    public void KanbanColumnsAreRenamedAndReordered()
    {
        Fresh("kanban.json");
        var store = new KanbanSettingsService();
        string[] Titles() => store.Load().Columns.OrderBy(c => c.Order).Select(c => c.Title).ToArray();
        Assert.Equal(["لم تبدأ", "قيد التنفيذ", "مكتملة"], Titles());

        store.Rename(TaskState.InProgress, "  جارية  ");
        // Starting from NotStarted, InProgress, Completed: moving Completed up swaps it with
        // InProgress. Moving NotStarted up from the top changes nothing. The renamed title comes
        // back trimmed.
        store.Move(TaskState.Completed, -1);
        store.Move(TaskState.NotStarted, -1);
        Assert.Equal(["لم تبدأ", "مكتملة", "جارية"], Titles());

        // A blank name brings back the default title, and moving NotStarted down swaps it with
        // Completed.
        store.Rename(TaskState.InProgress, " ");
        store.Move(TaskState.NotStarted, 1);
        Assert.Equal(["مكتملة", "لم تبدأ", "قيد التنفيذ"], Titles());
    }

    [Fact]
    public void WidgetsAreAddedRenamedPlacedAndRemoved()
    {
        Fresh("widgetconfig.json");
        var store = new TaskWidgetSettingsService();
        var first = store.AddWidget();
        var second = store.AddWidget("  جانبية ");

        store.RenameWidget(first.Id, " ");
        store.UpdatePosition(second.Id, 400, 300);
        Assert.Equal([("مهامي 1", 60d, 60d), ("جانبية", 400d, 300d)], store.Load().Widgets.Select(w => (w.Name, w.Left, w.Top)));

        store.RemoveWidget(first.Id);
        Assert.Equal([second.Id], store.Load().Widgets.Select(w => w.Id));
        // With one widget left, a new one is placed at 90,90, where the first widget added to an
        // empty list got 60,60.
        Assert.Equal((90d, 90d), (store.AddWidget().Left, store.Load().Widgets[^1].Top));
    }

    [Fact]
    public void AnOlderSingleWidgetIsMovedIntoTheListOnce()
    {
        // A file in the older shape, with one widget's fields at the top level and no widget list.
        File.WriteAllText(Fresh("widgetconfig.json"), """{ "Enabled": true, "Left": 500, "Top": 250 }""");
        var store = new TaskWidgetSettingsService();

        var widget = store.Load().Widgets.Single();
        Assert.Equal((500d, 250d), (widget.Left, widget.Top));

        // Once removed, it stays removed.
        store.RemoveWidget(widget.Id);
        Assert.Empty(store.Load().Widgets);
    }
}
