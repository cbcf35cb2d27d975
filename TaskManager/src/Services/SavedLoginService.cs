/*
 * Keeps the remembered email, password and auto-login user id in a JSON file under the user's
 * roaming application data folder. Only the password is encrypted, using Windows DPAPI for the
 * current user, before it is written. It is decrypted again on load. Load never throws: a missing,
 * unreadable or malformed file gives a fresh SavedLoginData.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using TaskManager.Models;

namespace TaskManager.Services;

public class SavedLoginService
{
    private static readonly string FilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskManager", "savedlogin.json");

    public SavedLoginData Load()
    {
        try
        {
            if (File.Exists(FilePath))
            {
                var json = File.ReadAllText(FilePath);
                var data = JsonSerializer.Deserialize<SavedLoginData>(json);
                if (data != null)
                {
                    if (!string.IsNullOrEmpty(data.Password)) data.Password = Unprotect(data.Password);
                    return data;
                }
            }
        }
        catch
        {
        }
        return new SavedLoginData();
    }

    public void Save(SavedLoginData data)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
        var password = data.Password;
        string json;
        try
        {
            if (!string.IsNullOrEmpty(password)) data.Password = Protect(password);
            json = JsonSerializer.Serialize(data, new JsonSerializerOptions { WriteIndented = true });
        }
        finally
        {
            // Restoring the value in finally leaves the caller's object holding the plain password
            // even if serialization throws, so Save never changes its argument.
            data.Password = password;
        }
        File.WriteAllText(FilePath, json);
    }

    private static string Protect(string value) =>
        Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(value), null, DataProtectionScope.CurrentUser));

    private static string Unprotect(string value)
    {
        try
        {
            return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(value), null, DataProtectionScope.CurrentUser));
        }
        catch (FormatException)
        {
            // A value that is not Base64 is returned unchanged, so a password stored in plain text
            // still loads.
            return value;
        }
        catch (CryptographicException)
        {
            // Data that cannot be decrypted for this Windows user is also returned as stored,
            // rather than failing the load.
            return value;
        }
    }

    public void RememberCredentials(string email, string password, int userId)
    {
        // This replaces the whole file with a new record.
        Save(new SavedLoginData { Email = email, Password = password, AutoLoginUserId = userId });
    }

    public void ClearAutoLogin()
    {
        var data = Load();
        data.AutoLoginUserId = null;
        Save(data);
    }
}
