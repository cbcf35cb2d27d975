using System;
using System.IO;
using System.Linq;
using System.Text.Json;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// Persists every floating widget configuration as JSON next to the rest
/// of the app data.
/// </summary>
public class TaskWidgetSettingsService
{
    /// <summary>
    /// One JSON file under %AppData%\TaskManager holds the settings for every widget.
    /// </summary>
    private static readonly string FilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskManager", "widgetconfig.json");

    public TaskWidgetSettings Load()
    {
        var settings = LoadRaw();
        // Migrate a settings file written by an older build that had one
        // implicit widget rather than a configured list.
        if (settings.Enabled && settings.Widgets.Count == 0)
        {
            // The old single position is reused. Enabled is cleared, so this migration runs only
            // once, and a widget the user removes later doesn't come back.
            settings.Enabled = false;
            settings.Widgets.Add(new WidgetConfig { Left = settings.Left, Top = settings.Top });
            Save(settings);
        }
        return settings;
    }

    private TaskWidgetSettings LoadRaw()
    {
        try
        {
            if (File.Exists(FilePath))
            {
                var json = File.ReadAllText(FilePath);
                var settings = JsonSerializer.Deserialize<TaskWidgetSettings>(json);
                if (settings != null) return settings;
            }
        }
        catch
        {
            // fall through to defaults
        }
        return new TaskWidgetSettings();
    }

    public void Save(TaskWidgetSettings settings)
    {
        // Creates the folder on first use.
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
        var json = JsonSerializer.Serialize(settings, new JsonSerializerOptions { WriteIndented = true });
        File.WriteAllText(FilePath, json);
    }

    public WidgetConfig AddWidget(string? name = null)
    {
        // Each change reloads the file and rewrites it in full, so the last writer wins.
        var settings = Load();
        // Cascades new widgets by 30px each. With two existing widgets, the new one opens at
        // 120,120.
        var offset = settings.Widgets.Count * 30;
        var widget = new WidgetConfig
        {
            Name = string.IsNullOrWhiteSpace(name) ? $"مهامي {settings.Widgets.Count + 1}" : name.Trim(),
            Left = 60 + offset,
            Top = 60 + offset
        };
        settings.Widgets.Add(widget);
        Save(settings);
        return widget;
    }

    public void RemoveWidget(string id)
    {
        var settings = Load();
        settings.Widgets.RemoveAll(w => w.Id == id);
        Save(settings);
    }

    public void RenameWidget(string id, string name)
    {
        // A blank name is ignored.
        if (string.IsNullOrWhiteSpace(name)) return;
        var settings = Load();
        var widget = settings.Widgets.FirstOrDefault(w => w.Id == id);
        if (widget == null) return;
        widget.Name = name.Trim();
        Save(settings);
    }

    public void UpdatePosition(string id, double left, double top)
    {
        var settings = Load();
        var widget = settings.Widgets.FirstOrDefault(w => w.Id == id);
        if (widget == null) return;
        widget.Left = left;
        widget.Top = top;
        Save(settings);
    }
}
