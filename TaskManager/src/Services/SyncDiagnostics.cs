using System.IO;

namespace TaskManager.Services;

/// <summary>
/// A bounded, best-effort log of what the sync engine did.
/// The file is cleared once it grows past 256 KiB, and writing never throws.
/// </summary>
internal static class SyncDiagnostics
{
    private const long MaximumBytes = 256 * 1024;

    public static void Write(string message)
    {
        try
        {
            var folder = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "TaskManager");
            Directory.CreateDirectory(folder);
            var path = Path.Combine(folder, "sync.log");
            // The log is emptied once it passes 262,144 bytes, so it can exceed the limit by one
            // line before that.
            if (File.Exists(path) && new FileInfo(path).Length > MaximumBytes)
                File.WriteAllText(path, string.Empty);
            // Timestamps use local time to the millisecond.
            File.AppendAllText(path,
                $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {message}{Environment.NewLine}");
        }
        catch
        {
        }
    }
}
