using System.IO;
using System.Text.Json;

namespace TaskManager.Models;

/// <summary>
/// Keeps the last subscription status the server gave for each email, so that an offline start
/// can still decide the lock. It decides nothing the server didn't say: no record, a status that
/// is not active, or one past its end date all lock.
/// </summary>
public class LicenseCache
{
    private static readonly string FilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskManager", "license.json");

    private readonly object _lock = new();

    public void Save(string email, SubscriptionStatus status)
    {
        lock (_lock)
        {
            var all = Load();
            all[Key(email)] = status;
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
            File.WriteAllText(FilePath, JsonSerializer.Serialize(all));
        }
    }

    public LicenseVerdict Evaluate(string email)
    {
        SubscriptionStatus? status;
        lock (_lock) Load().TryGetValue(Key(email), out status);
        if (status is null) return new LicenseVerdict(LicenseVerdictKind.Unverified);
        if (!status.Active || status.ExpiresAt is { } end && end <= DateTime.UtcNow)
            return new LicenseVerdict(LicenseVerdictKind.Expired);
        return new LicenseVerdict(LicenseVerdictKind.Valid);
    }

    private static string Key(string email) => email.Trim().ToLowerInvariant();

    private static Dictionary<string, SubscriptionStatus> Load()
    {
        try
        {
            if (File.Exists(FilePath))
                return JsonSerializer.Deserialize<Dictionary<string, SubscriptionStatus>>(File.ReadAllText(FilePath))
                       ?? new();
        }
        catch { }
        return new();
    }
}
