using Microsoft.Win32;

namespace TaskManager.Services;

/// <summary>
/// Writes this product's Run-key values under HKCU\…\Run.
/// The two autostart settings are independent: the app launches the current
/// executable, the widgets shelf launches it with the --widget flag.
/// </summary>
public class StartupRegistryService
{
    public const string WidgetArg = "--widget";
    private const string RunKeyPath = @"Software\Microsoft\Windows\CurrentVersion\Run";
    private const string AppValueName = "TaskManager";
    private const string WidgetValueName = "TaskManagerWidgets";

    public void SetAppAutoStart(bool enabled) => SetValue(AppValueName, enabled, null);
    public void SetWidgetAutoStart(bool enabled) => SetValue(WidgetValueName, enabled, WidgetArg);

    /// <summary>
    /// Only the value's presence is checked, so a value pointing at another executable still counts
    /// as on.
    /// </summary>
    public bool IsAppAutoStartOn => ReadValue(AppValueName) is not null;
    public bool IsWidgetAutoStartOn => ReadValue(WidgetValueName) is not null;

    private static void SetValue(string name, bool enabled, string? args)
    {
        try
        {
            // The key is opened writable, or created if it is missing.
            using var key = Registry.CurrentUser.OpenSubKey(RunKeyPath, true)
                         ?? Registry.CurrentUser.CreateSubKey(RunKeyPath);
            if (key is null) return;
            // Passing false means disabling a value that is already absent does not throw.
            if (!enabled) { key.DeleteValue(name, false); return; }
            var exe = Environment.ProcessPath;
            if (string.IsNullOrWhiteSpace(exe)) return;
            // The path is quoted so paths with spaces still parse, and arguments follow the quote,
            // e.g. "C:\Apps\TaskManager.exe" --widget.
            key.SetValue(name, args is null ? $"\"{exe}\"" : $"\"{exe}\" {args}");
        }
        catch { /* best-effort: never let a registry failure break the caller */ }
    }

    private static string? ReadValue(string name)
    {
        try
        {
            using var key = Registry.CurrentUser.OpenSubKey(RunKeyPath, false);
            return key?.GetValue(name) as string;
        }
        catch { return null; }
    }
}
