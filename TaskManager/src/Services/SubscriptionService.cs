using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// The desktop app's relationship with the server is three calls, all
/// on /api/taskmanager-app/*:
///   GET  plans              list the plans
///   POST subscription/status  email (+ name on a brand-new account) → subscription status
///   POST subscription/proof   multipart email/user_name/plan_id + proof_image
/// </summary>
public class SubscriptionService
{
    private const string DefaultBaseUrl = "https://subscriptions.example/api/taskmanager-app";
    private static string BaseUrl => ServerAddress.Resolve(DefaultBaseUrl);

    private readonly LicenseCache _licenseCache;
    /// <summary>
    /// The client's 30 s timeout still applies on top of any per-call token.
    /// </summary>
    private readonly HttpClient _http = new() { Timeout = TimeSpan.FromSeconds(30) };

    public SubscriptionService(LicenseCache licenseCache)
    {
        _licenseCache = licenseCache;
    }

    public async Task<PlansResponse> GetPlansAsync()
    {
        using var response = await _http.GetAsync($"{BaseUrl}/plans");
        // A non-success status throws, and a JSON null body becomes an empty PlansResponse.
        response.EnsureSuccessStatusCode();
        return System.Text.Json.JsonSerializer.Deserialize<PlansResponse>(
                   await response.Content.ReadAsStringAsync())
               ?? new PlansResponse();
    }

    /// <summary>
    /// timeout only tightens the HttpClient's 30s default — a short timeout lets
    /// a dead connection fall back to the cached license quickly, while callers
    /// that pass none keep the full 30s.
    /// </summary>
    public async Task<SubscriptionStatus> GetStatusAsync(string email, string? name = null, TimeSpan? timeout = null)
    {
        // The effective limit is the smaller of this and the client's 30 s. For example, 3 s
        // cancels after 3 s, while 60 s still stops at 30 s.
        using var cts = new CancellationTokenSource(timeout ?? TimeSpan.FromSeconds(30));
        // name is sent as JSON null when it is not given.
        var body = System.Text.Json.JsonSerializer.Serialize(new { email, name });
        using var content = new StringContent(body, Encoding.UTF8, "application/json");
        using var request = new HttpRequestMessage(HttpMethod.Post, $"{BaseUrl}/subscription/status")
        {
            Content = content
        };
        request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
        using var response = await _http.SendAsync(request, cts.Token);
        // Failures and timeouts throw before this point, so only successful answers reach the
        // license cache.
        response.EnsureSuccessStatusCode();
        var parsed = System.Text.Json.JsonSerializer.Deserialize<SubscriptionStatus>(
                         await response.Content.ReadAsStringAsync(cts.Token))
                     ?? new SubscriptionStatus();
        // Remember the authoritative answer so a later offline start can reuse it
        _licenseCache.Save(email, parsed);
        return parsed;
    }

    public async Task<string?> SubmitProofAsync(string email, string userName, string planId, string receiptPath)
    {
        using var form = new MultipartFormDataContent
        {
            { new StringContent(email), "email" },
            { new StringContent(userName), "user_name" },
            { new StringContent(planId), "plan_id" }
        };
        // The file stays open until the method returns, after the request has been sent.
        await using var stream = File.OpenRead(receiptPath);
        var fileContent = new StreamContent(stream);
        fileContent.Headers.ContentType = new MediaTypeHeaderValue(ContentTypeFor(receiptPath));
        form.Add(fileContent, "proof_image", Path.GetFileName(receiptPath));
        HttpMultipartFix.UnquoteBoundary(form);

        using var request = new HttpRequestMessage(HttpMethod.Post, $"{BaseUrl}/subscription/proof")
        {
            Content = form
        };
        request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
        using var response = await _http.SendAsync(request);
        // Null means the upload succeeded, and any string is a message to show the user.
        if (response.IsSuccessStatusCode) return null;

        var body = await response.Content.ReadAsStringAsync();
        try
        {
            using var doc = System.Text.Json.JsonDocument.Parse(body);
            var root = doc.RootElement;
            // Validation errors come first — they're what the user can act on
            if (root.TryGetProperty("errors", out var errors))
            {
                // Only the first message of the first field is returned.
                foreach (var field in errors.EnumerateObject())
                    foreach (var msg in field.Value.EnumerateArray())
                        return msg.GetString();
            }
            if (root.TryGetProperty("message", out var message))
                return message.GetString();
        }
        catch (System.Text.Json.JsonException)
        {
            // Non-JSON error page — fall through to the generic line
        }
        // This fallback includes the numeric status, e.g. 422 or 500.
        return $"تعذّر إرسال الوصل (رمز الخطأ {(int)response.StatusCode}).";
    }

    /// <summary>
    /// The extension is matched ignoring case, and anything other than .png or .webp, including
    /// .jpg, is labelled image/jpeg.
    /// </summary>
    private static string ContentTypeFor(string path) =>
        Path.GetExtension(path).ToLowerInvariant() switch
        {
            ".png" => "image/png",
            ".webp" => "image/webp",
            _ => "image/jpeg"
        };
}
