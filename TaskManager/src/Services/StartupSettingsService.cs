/*
 * Loads and saves the startup settings as indented JSON under the user's roaming application-data
 * folder. Load returns fresh defaults when the file is missing, unreadable, malformed or null.
 * Save lets I/O errors reach the caller.
 */
using System.IO;
using System.Text.Json;
using TaskManager.Models;

namespace TaskManager.Services;

public class StartupSettingsService
{
    private static readonly string FilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "TaskManager", "startupconfig.json");

    public StartupSettings Load()
    {
        try
        {
            if (File.Exists(FilePath))
            {
                var json = File.ReadAllText(FilePath);
                var settings = JsonSerializer.Deserialize<StartupSettings>(json);
                if (settings != null) return settings;
            }
        }
        catch { }
        return new StartupSettings();
    }

    public void Save(StartupSettings settings)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
        var json = JsonSerializer.Serialize(settings, new JsonSerializerOptions { WriteIndented = true });
        File.WriteAllText(FilePath, json);
    }
}
