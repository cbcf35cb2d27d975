using System.Net;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Text.Json.Serialization;

namespace TaskManager.Services;

/// <summary>
/// Client of the sign-in server, on /api/taskmanager-app/auth/*:
///   POST register {email,password,name} → {access_token}
///   POST login {email,password} → {name,avatar_url,access_token}; 401 wrong password, 403 unverified, 404 no account
///   POST check-email {email} → {exists}
///   POST recovery {email}; POST recovery/verify {email,code} → {access_token}
///   PUT password {password}, PUT email {email}, PUT name {name}, POST avatar (multipart "avatar"), with the token.
/// Lookups answer null or false when the server can't be reached; updates throw.
/// </summary>
public class ServerAuthClient
{
    public enum LoginOutcome { Success, InvalidPassword, Unverified, NotFound, NetworkError }

    private const string DefaultBaseUrl = "https://sync.example/api/taskmanager-app/auth";

    private static string BaseUrl => ServerAddress.Resolve(DefaultBaseUrl);

    private readonly HttpClient _http = new() { Timeout = TimeSpan.FromSeconds(15) };

    private sealed class TokenReply
    {
        [JsonPropertyName("name")] public string? Name { get; set; }
        [JsonPropertyName("avatar_url")] public string? AvatarUrl { get; set; }
        [JsonPropertyName("access_token")] public string? AccessToken { get; set; }
        [JsonPropertyName("exists")] public bool Exists { get; set; }
    }

    public async Task<string?> RegisterVerifiedAsync(string email, string password, string name) =>
        (await PostForReplyAsync("register", new { email, password, name }))?.AccessToken;

    /// <summary>Null when the server can't tell.</summary>
    public async Task<bool?> CheckEmailExistsAsync(string email) =>
        (await PostForReplyAsync("check-email", new { email }))?.Exists;

    /// <summary>Asks the server to send a recovery code to the email.</summary>
    public async Task<bool> RequestRecoveryAsync(string email)
    {
        try
        {
            using var response = await _http.PostAsJsonAsync($"{BaseUrl}/recovery", new { email });
            return response.IsSuccessStatusCode;
        }
        catch { return false; }
    }

    /// <summary>The access token that a right code gives, else null.</summary>
    public async Task<string?> VerifyRecoveryAsync(string email, string code) =>
        (await PostForReplyAsync("recovery/verify", new { email, code }))?.AccessToken;

    /// <summary>The server's answer to a successful POST; null for a refusal or no connection.</summary>
    private async Task<TokenReply?> PostForReplyAsync(string path, object body)
    {
        try
        {
            using var response = await _http.PostAsJsonAsync($"{BaseUrl}/{path}", body);
            if (!response.IsSuccessStatusCode) return null;
            return await response.Content.ReadFromJsonAsync<TokenReply>();
        }
        catch { return null; }
    }

    public async Task<(LoginOutcome Outcome, string? Name, string? AccessToken, string? AvatarUrl)> LoginAsync(string email, string password)
    {
        try
        {
            using var response = await _http.PostAsJsonAsync($"{BaseUrl}/login", new { email, password });
            switch (response.StatusCode)
            {
                case HttpStatusCode.OK:
                    var reply = await response.Content.ReadFromJsonAsync<TokenReply>();
                    return (LoginOutcome.Success, reply?.Name, reply?.AccessToken, reply?.AvatarUrl);
                case HttpStatusCode.Unauthorized: return (LoginOutcome.InvalidPassword, null, null, null);
                case HttpStatusCode.Forbidden: return (LoginOutcome.Unverified, null, null, null);
                case HttpStatusCode.NotFound: return (LoginOutcome.NotFound, null, null, null);
                default: return (LoginOutcome.NetworkError, null, null, null);
            }
        }
        catch { return (LoginOutcome.NetworkError, null, null, null); }
    }

    public Task UpdatePasswordAsync(string accessToken, string newPassword) =>
        PutAsync("password", accessToken, new { password = newPassword });

    public Task UpdateEmailAsync(string accessToken, string newEmail) =>
        PutAsync("email", accessToken, new { email = newEmail });

    public Task UpdateNameAsync(string accessToken, string name) =>
        PutAsync("name", accessToken, new { name });

    public async Task UploadAvatarAsync(string accessToken, string picturePath)
    {
        using var form = new MultipartFormDataContent();
        await using var stream = File.OpenRead(picturePath);
        form.Add(new StreamContent(stream), "avatar", Path.GetFileName(picturePath));
        HttpMultipartFix.UnquoteBoundary(form);
        using var request = new HttpRequestMessage(HttpMethod.Post, $"{BaseUrl}/avatar") { Content = form };
        request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
        using var response = await _http.SendAsync(request);
        response.EnsureSuccessStatusCode();
    }

    private async Task PutAsync(string path, string accessToken, object body)
    {
        using var request = new HttpRequestMessage(HttpMethod.Put, $"{BaseUrl}/{path}") { Content = JsonContent.Create(body) };
        request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
        using var response = await _http.SendAsync(request);
        response.EnsureSuccessStatusCode();
    }
}
