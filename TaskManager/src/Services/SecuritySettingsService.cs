/*
 * Stores the PIN lock settings as JSON in the roaming application data folder and checks PINs
 * against a salted PBKDF2 hash. SetPin and DisablePin each load the current settings, change only
 * the PIN fields and save them back, so other settings are kept. Load falls back to a fresh
 * SecuritySettings when the file is missing or unreadable.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using TaskManager.Models;

namespace TaskManager.Services;

public class SecuritySettingsService
{
    private static readonly string FilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskManager", "securityconfig.json");

    public SecuritySettings Load()
    {
        try
        {
            if (File.Exists(FilePath))
            {
                var json = File.ReadAllText(FilePath);
                var settings = JsonSerializer.Deserialize<SecuritySettings>(json);
                if (settings != null) return settings;
            }
        }
        catch
        {
        }
        return new SecuritySettings();
    }

    public void Save(SecuritySettings settings)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
        var json = JsonSerializer.Serialize(settings, new JsonSerializerOptions { WriteIndented = true });
        File.WriteAllText(FilePath, json);
    }

    public void SetPin(string pin)
    {
        var settings = Load();
        // A new 16-byte random salt on every SetPin means the same PIN produces a different stored
        // hash each time it is set.
        var salt = RandomNumberGenerator.GetBytes(16);
        var hash = Hash(pin, salt);

        settings.PinHash = Convert.ToBase64String(hash);
        settings.PinSalt = Convert.ToBase64String(salt);
        settings.PinLockEnabled = true;
        Save(settings);
    }

    public void DisablePin()
    {
        var settings = Load();
        settings.PinLockEnabled = false;
        settings.PinHash = null;
        settings.PinSalt = null;
        Save(settings);
    }

    public bool VerifyPin(string pin)
    {
        var settings = Load();
        // With no stored hash or salt, every PIN is rejected, whatever PinLockEnabled holds.
        if (string.IsNullOrEmpty(settings.PinHash) || string.IsNullOrEmpty(settings.PinSalt))
            return false;

        var saltBytes = Convert.FromBase64String(settings.PinSalt);
        var computed = Hash(pin, saltBytes);
        var stored = Convert.FromBase64String(settings.PinHash);

        // The comparison time does not depend on where the bytes first differ, and arrays of
        // different lengths return false.
        return CryptographicOperations.FixedTimeEquals(computed, stored);
    }

    /// <summary>
    /// Derives a 32-byte key with SHA-256 and 100,000 iterations. SetPin and VerifyPin share this
    /// method, so changing these values makes existing stored hashes stop matching.
    /// </summary>
    private static byte[] Hash(string pin, byte[] salt) =>
        Rfc2898DeriveBytes.Pbkdf2(Encoding.UTF8.GetBytes(pin), salt, 100_000, HashAlgorithmName.SHA256, 32);
}
