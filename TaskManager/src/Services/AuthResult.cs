using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>The outcome of a sign-in, registration or account change: the user, or a message to show.</summary>
public class AuthResult
{
    public bool Success { get; private init; }
    public string? ErrorMessage { get; private init; }
    public User? User { get; private init; }

    public static AuthResult Ok(User user) => new() { Success = true, User = user };

    public static AuthResult Fail(string message) => new() { ErrorMessage = message };
}
