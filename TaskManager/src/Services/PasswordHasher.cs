using System.Security.Cryptography;

namespace TaskManager.Services;

/// <summary>Salted PBKDF2-SHA256 for account passwords; hash and salt are stored as Base64.</summary>
public static class PasswordHasher
{
    private const int Iterations = 100_000;

    public static (string Hash, string Salt) Hash(string password)
    {
        var salt = RandomNumberGenerator.GetBytes(16);
        return (Convert.ToBase64String(Derive(password, salt)), Convert.ToBase64String(salt));
    }

    /// <summary>False for a wrong password and for a hash or salt that is not Base64.</summary>
    public static bool Verify(string password, string hash, string salt)
    {
        try
        {
            var computed = Derive(password, Convert.FromBase64String(salt));
            return CryptographicOperations.FixedTimeEquals(computed, Convert.FromBase64String(hash));
        }
        catch (FormatException) { return false; }
    }

    private static byte[] Derive(string password, byte[] salt) =>
        Rfc2898DeriveBytes.Pbkdf2(password, salt, Iterations, HashAlgorithmName.SHA256, 32);
}
