// Stand-in server, written for this repository: its in-memory state and JSON helpers; see Program.cs.
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.Json.Nodes;
using Microsoft.AspNetCore.Http.Features;

namespace TaskServer;

/// <summary>An account of the sign-in stand-in. The password is kept as given, in memory only.</summary>
public sealed class Account
{
    public int Id { get; init; }
    public string Email { get; set; } = string.Empty;
    public string Password { get; set; } = string.Empty;
    public string Name { get; set; } = string.Empty;
    public bool Verified { get; set; }
    public byte[]? Avatar { get; set; }
}

/// <summary>A room: its owner is also its first member; removed users can't join it again.</summary>
public sealed class Room
{
    public string Code { get; init; } = string.Empty;
    public int OwnerId { get; init; }
    public List<int> Members { get; } = new();
    public HashSet<int> Removed { get; } = new();
    /// <summary>The room's chat: each message as sent, with the account that sent it.</summary>
    public List<RoomNote> Notes { get; } = new();
    /// <summary>Receipts as sent, one per message and reader.</summary>
    public List<JsonObject> Receipts { get; } = new();
}

public sealed record RoomNote(int SenderId, JsonObject Row);

public sealed record ActiveSubscription(string PlanId, DateTime? ExpiresAt);

public sealed record PaymentProof(string PlanId, string UserName, string FileName, byte[] Image, string Status);

public sealed record UpdateRelease(int Id, Version Version, string VersionText, string? Notes, byte[] File, string Sha256);

/// <summary>
/// Everything the server knows, behind one lock. Handlers read their request first, then take
/// <see cref="Gate"/> for the whole change.
/// </summary>
public sealed class ServerState
{
    public static readonly string[] Resources =
        ["projects", "folders", "tasks", "sticky-notes", "time-entries", "paused-time-sessions", "folder-files"];

    public object Gate { get; } = new();

    // Sign-in
    public List<Account> Accounts { get; } = new();
    public Dictionary<string, int> Tokens { get; } = new();
    public Dictionary<string, string> PendingRecoveryCodes { get; } = new();
    public Dictionary<string, string> LastRecoveryCodes { get; } = new();

    // Account sync: rows per (user, resource) keyed by id, and file bytes per (user, resource, id)
    public Dictionary<(int User, string Resource), Dictionary<string, JsonObject>> Rows { get; } = new();
    public Dictionary<(int User, string Resource, string Id), byte[]> Contents { get; } = new();

    // Room sharing, rows kept as sent
    public List<JsonObject> SharedTasks { get; } = new();
    public List<JsonObject> SharedProjects { get; } = new();
    public List<JsonObject> TaskHistory { get; } = new();
    public List<JsonObject> TaskEntries { get; } = new();

    // Rooms
    public Dictionary<string, Room> Rooms { get; } = new();

    // Subscriptions and updates, keyed by normalised email
    public Dictionary<string, ActiveSubscription> ActiveSubscriptions { get; } = new();
    public Dictionary<string, PaymentProof> LatestProofs { get; } = new();
    public List<UpdateRelease> Updates { get; } = new();

    public static string EmailKey(string email) => email.Trim().ToLowerInvariant();

    public Account? FindByEmail(string email) =>
        Accounts.FirstOrDefault(a => EmailKey(a.Email) == EmailKey(email));

    public Account? FindById(int id) => Accounts.FirstOrDefault(a => a.Id == id);

    public Account AddAccount(string email, string password, string name, bool verified)
    {
        var account = new Account
        {
            Id = Accounts.Count + 1,
            Email = email.Trim(),
            Password = password,
            Name = string.IsNullOrWhiteSpace(name) ? email.Trim().Split('@')[0] : name.Trim(),
            Verified = verified
        };
        Accounts.Add(account);
        return account;
    }

    public string IssueToken(Account account)
    {
        var token = Convert.ToHexStringLower(RandomNumberGenerator.GetBytes(24));
        Tokens[token] = account.Id;
        return token;
    }

    /// <summary>The account of the request's "Authorization: Bearer" token, or null.</summary>
    public Account? UserOf(HttpRequest request)
    {
        var header = request.Headers.Authorization.ToString();
        if (!header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)) return null;
        var token = header["Bearer ".Length..].Trim();
        return Tokens.TryGetValue(token, out var id) ? FindById(id) : null;
    }

    public Dictionary<string, JsonObject> RowsOf(int user, string resource)
    {
        if (!Rows.TryGetValue((user, resource), out var rows))
        {
            rows = new Dictionary<string, JsonObject>();
            Rows[(user, resource)] = rows;
        }
        return rows;
    }
}

/// <summary>Small helpers for JSON bodies read as <see cref="JsonObject"/>.</summary>
public static class Json
{
    /// <summary>The body as a JSON object; null when it is empty, not JSON, or not an object.</summary>
    public static async Task<JsonObject?> ReadObjectAsync(HttpRequest request)
    {
        try
        {
            return await JsonNode.ParseAsync(request.Body) as JsonObject;
        }
        catch (JsonException)
        {
            return null;
        }
    }

    /// <summary>A string or number property, its name matched ignoring case; null otherwise.</summary>
    public static string? Text(JsonObject? obj, string name)
    {
        if (obj is null) return null;
        foreach (var (key, value) in obj)
        {
            if (!string.Equals(key, name, StringComparison.OrdinalIgnoreCase) || value is not JsonValue v) continue;
            return v.GetValueKind() switch
            {
                JsonValueKind.String => v.GetValue<string>(),
                JsonValueKind.Number => v.ToJsonString(),
                _ => null
            };
        }
        return null;
    }

    /// <summary>Replaces every case variant of <paramref name="name"/> with one property of that name.</summary>
    public static void Set(JsonObject obj, string name, JsonNode? value)
    {
        foreach (var key in obj.Select(p => p.Key).Where(k => string.Equals(k, name, StringComparison.OrdinalIgnoreCase)).ToList())
        {
            obj.Remove(key);
        }
        obj[name] = value;
    }

    /// <summary>
    /// A path segment counted from the end (0 = last), decoded from the raw request target: route
    /// values keep "%2F" encoded but decode "%25", so they can't tell an escaped "/" apart.
    /// </summary>
    public static string RawSegment(HttpRequest request, int fromEnd)
    {
        var target = request.HttpContext.Features.Get<IHttpRequestFeature>()?.RawTarget ?? request.Path.Value ?? "";
        var segments = target.Split('?')[0].TrimEnd('/').Split('/');
        return Uri.UnescapeDataString(segments[^(fromEnd + 1)]);
    }

    public static IResult Error(int status, string message) => Results.Json(new { message }, statusCode: status);
}
