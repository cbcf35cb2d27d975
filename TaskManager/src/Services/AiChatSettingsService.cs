using System.IO;
using System.Text.Json;
using System.Text.Json.Nodes;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// Persists the AI assistant's model and confirmation setting beside the
/// app's other per-user data. The API key deliberately doesn't live here, so
/// it never lands in plain text in this file.
/// </summary>
public class AiChatSettingsService
{
    private static readonly string FilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "TaskManager", "aichat.json");

    public AiChatSettings Load()
    {
        try
        {
            // A missing file, unparseable JSON or a wrong-typed value all fall through to the
            // defaults below. The defaults are then written, which replaces a bad file.
            if (File.Exists(FilePath))
            {
                var node = JsonNode.Parse(File.ReadAllText(FilePath));
                if (node != null)
                {
                    // Missing keys default one by one, so a file holding only RequireConfirmation
                    // keeps that value.
                    var model = node["Model"]?.GetValue<string>() ?? "openrouter/free";
                    var confirm = node["RequireConfirmation"]?.GetValue<bool>() ?? true;
                    var loaded = new AiChatSettings { Model = model, RequireConfirmation = confirm };
                    // A previously saved gpt-4o-mini choice is healed back to
                    // the free default on load and saved again.
                    if (loaded.Model == "openai/gpt-4o-mini")
                    {
                        loaded.Model = "openrouter/free";
                        // Written straight back so the retired id isn't read again on the next
                        // load.
                        Save(loaded);
                    }
                    return loaded;
                }
            }
        }
        catch
        {
        }
        var settings = new AiChatSettings { Model = "openrouter/free", RequireConfirmation = true };
        Save(settings);
        return settings;
    }

    public void Save(AiChatSettings settings)
    {
        // Creates the folder on first run; an existing folder is left as is.
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
        var node = new JsonObject
        {
            ["Model"] = settings.Model,
            ["RequireConfirmation"] = settings.RequireConfirmation,
        };
        File.WriteAllText(FilePath, node.ToJsonString(new JsonSerializerOptions { WriteIndented = true }));
    }
}
