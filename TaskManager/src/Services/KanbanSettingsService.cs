/*
 * Loads and saves the board's column settings as indented JSON under the user's application data
 * folder. Load repairs what it reads so each TaskState has a column, and Rename and Move each
 * reload the file, change one column and write the whole settings back.
 */
using System.IO;
using System.Text.Json;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>The board's column titles and order, kept in kanban.json beside the other settings.</summary>
public class KanbanSettingsService
{
    private static readonly string FilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskManager", "kanban.json");

    /// <summary>Always one column per TaskState: a missing one is added with its default title.</summary>
    public KanbanSettings Load()
    {
        KanbanSettings? settings = null;
        try
        {
            if (File.Exists(FilePath))
                settings = JsonSerializer.Deserialize<KanbanSettings>(File.ReadAllText(FilePath));
        }
        catch { }
        // A missing file, a read or parse failure, or a JSON null all end here with default
        // settings.
        settings ??= new KanbanSettings();
        foreach (var status in Enum.GetValues<TaskState>())
        {
            // A missing column takes its enum value as Order; columns already present keep theirs.
            if (settings.Columns.All(c => c.Status != status))
                settings.Columns.Add(new KanbanColumnSettings
                {
                    Status = status, Order = (int)status, Title = DefaultTitle(status)
                });
        }
        return settings;
    }

    public void Save(KanbanSettings settings)
    {
        // Creates the folder on first save; an existing folder is left as it is.
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
        File.WriteAllText(FilePath, JsonSerializer.Serialize(settings, new JsonSerializerOptions { WriteIndented = true }));
    }

    /// <summary>A blank title puts the default back.</summary>
    public void Rename(TaskState status, string title)
    {
        var settings = Load();
        settings.Columns.First(c => c.Status == status).Title =
            string.IsNullOrWhiteSpace(title) ? DefaultTitle(status) : title.Trim();
        Save(settings);
    }

    /// <summary>Moves a column delta places (-1 earlier, 1 later); at either end it stays.</summary>
    public void Move(TaskState status, int delta)
    {
        var settings = Load();
        var ordered = settings.Columns.OrderBy(c => c.Order).ToList();
        var from = ordered.FindIndex(c => c.Status == status);
        // With three columns, moving the first by -1 gives from 0 and to 0, so the column stays
        // put.
        var to = Math.Clamp(from + delta, 0, ordered.Count - 1);
        var column = ordered[from];
        ordered.RemoveAt(from);
        ordered.Insert(to, column);
        // Orders are renumbered 0 to n-1 after each move, so gaps or repeats read from the file
        // disappear.
        for (var i = 0; i < ordered.Count; i++) ordered[i].Order = i;
        Save(settings);
    }

    private static string DefaultTitle(TaskState status) => status switch
    {
        TaskState.InProgress => "قيد التنفيذ",
        TaskState.Completed => "مكتملة",
        _ => "لم تبدأ"
    };
}
