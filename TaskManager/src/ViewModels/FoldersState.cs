using System.IO;
using System.Text.Json;

namespace TaskManager.ViewModels;

public enum FolderSortKey { Name, Date, Size, Type }

public enum FolderViewMode { LargeIcons, SmallIcons, Details }

/// <summary>
/// Per-user persisted state for the Folders screen, so reopening the page lands on the exact folder
/// the employee was using, with their preferred sort and view mode restored.
/// </summary>
public class FoldersState
{
    public int? FolderId { get; set; }
    public FolderSortKey SortKey { get; set; }
    public bool SortDescending { get; set; }
    public FolderViewMode ViewMode { get; set; } = FolderViewMode.LargeIcons;
    public bool ShowSidebar { get; set; } = true;
}

/// <summary>
/// Stores the Folders screen state in a small JSON file in %LocalAppData%, keyed by user id so the
/// state never bleeds between accounts on the same workstation.
/// </summary>
internal static class FoldersStateStore
{
    private static string FilePath => Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "TaskManager", "folders-state.json");

    /// <summary>
    /// Returns an empty map when the file is missing or unreadable, or when it holds JSON null.
    /// </summary>
    private static Dictionary<string, FoldersState> ReadAll()
    {
        try
        {
            if (File.Exists(FilePath))
                return JsonSerializer.Deserialize<Dictionary<string, FoldersState>>(File.ReadAllText(FilePath))
                       ?? new Dictionary<string, FoldersState>();
        }
        catch
        {
            // Best effort — a corrupt file simply resets to defaults.
        }
        return new Dictionary<string, FoldersState>();
    }

    public static FoldersState Load(int userId)
        => ReadAll().TryGetValue(userId.ToString(), out var s) ? s : new FoldersState();

    public static void Save(int userId, FoldersState state)
    {
        try
        {
            // Read-modify-write keeps other users' entries; if the file cannot be read, it is
            // rewritten with only this user.
            var all = ReadAll();
            all[userId.ToString()] = state;
            // Creates the folder on the first save.
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
            File.WriteAllText(FilePath, JsonSerializer.Serialize(all));
        }
        catch
        {
            // Persistence is best-effort — never block the UI over it.
        }
    }
}
