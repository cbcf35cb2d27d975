using System.IO;
using System.Text.Json;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>The room-sharing settings: whether tasks and projects are shared, in which room, and how
/// far members may change each other's items.</summary>
public class SharedNotesConfig
{
    public bool DataSyncEnabled { get; set; }
    /// <summary>The room the user is in now; blank when in none.</summary>
    public string RoomCode { get; set; } = string.Empty;
    /// <summary>The code of the user's own room, which others join to share with him.</summary>
    public string OwnRoomCode { get; set; } = string.Empty;
    public TaskSharingMode SharingMode { get; set; }
}

/// <summary>Keeps <see cref="SharedNotesConfig"/> in sharednotes.json beside the other settings.</summary>
public class SharedNotesConfigService
{
    private static readonly string FilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskManager", "sharednotes.json");

    public SharedNotesConfig Load()
    {
        try
        {
            if (File.Exists(FilePath))
            {
                var config = JsonSerializer.Deserialize<SharedNotesConfig>(File.ReadAllText(FilePath));
                if (config != null) return config;
            }
        }
        catch { }
        return new SharedNotesConfig();
    }

    public void Save(SharedNotesConfig config)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
        File.WriteAllText(FilePath, JsonSerializer.Serialize(config, new JsonSerializerOptions { WriteIndented = true }));
    }
}
