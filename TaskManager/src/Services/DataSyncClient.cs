using System.Net;
using System.Net.Http.Headers;
using System.Net.Http.Json;

namespace TaskManager.Services;

/// <summary>
/// REST client of the account sync server, one collection per resource (projects, folders, tasks,
/// sticky-notes, time-entries, paused-time-sessions, folder-files), rows keyed by their SyncUid:
///   GET {resource}                      list the user's rows
///   POST {resource}                     create (409 when the id is taken)
///   POST {resource}/insert              insert (409 when the id is taken)
///   PUT {resource}                      upsert by the body's Id
///   PUT {resource}/{uid}                update
///   DELETE {resource}/{uid}             delete (an absent row counts as deleted)
///   PUT/GET {resource}/{uid}/content    a file's bytes
/// Every call carries the user's access token and throws when the server refuses or can't be reached.
/// </summary>
public class DataSyncClient
{
    private const string DefaultBaseUrl = "https://sync.example/api/taskmanager-app/data";
    private static string BaseUrl => ServerAddress.Resolve(DefaultBaseUrl);

    private readonly HttpClient _http = new() { Timeout = TimeSpan.FromSeconds(60) };

    public async Task CreateAsync<T>(string resource, T dto, string? token)
    {
        using var response = await SendAsync(HttpMethod.Post, resource, token, JsonContent.Create(dto));
    }

    public async Task<TResponse> CreateAsync<TRequest, TResponse>(string resource, TRequest dto, string? token)
    {
        using var response = await SendAsync(HttpMethod.Post, resource, token, JsonContent.Create(dto));
        return (await response.Content.ReadFromJsonAsync<TResponse>())!;
    }

    public async Task InsertAsync<T>(string resource, T dto, string? token)
    {
        using var response = await SendAsync(HttpMethod.Post, $"{resource}/insert", token, JsonContent.Create(dto));
    }

    public async Task UpsertAsync<T>(string resource, T dto, string? token)
    {
        using var response = await SendAsync(HttpMethod.Put, resource, token, JsonContent.Create(dto));
    }

    public async Task UpdateAsync<T>(string resource, string syncUid, T dto, string? token)
    {
        using var response = await SendAsync(HttpMethod.Put, $"{resource}/{Uri.EscapeDataString(syncUid)}", token, JsonContent.Create(dto));
    }

    public async Task DeleteAsync(string resource, string syncUid, string? token)
    {
        using var response = await SendAsync(HttpMethod.Delete, $"{resource}/{Uri.EscapeDataString(syncUid)}", token, null);
    }

    public async Task<List<T>> ListAsync<T>(string resource, string? token)
    {
        using var response = await SendAsync(HttpMethod.Get, resource, token, null);
        return await response.Content.ReadFromJsonAsync<List<T>>() ?? new List<T>();
    }

    public async Task UploadFileContentAsync(string resource, string syncUid, string filePath, string? token)
    {
        await using var stream = File.OpenRead(filePath);
        var content = new StreamContent(stream);
        content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
        using var response = await SendAsync(HttpMethod.Put, $"{resource}/{Uri.EscapeDataString(syncUid)}/content", token, content);
    }

    public async Task<byte[]> DownloadFileContentAsync(string resource, string syncUid, string? token)
    {
        using var response = await SendAsync(HttpMethod.Get, $"{resource}/{Uri.EscapeDataString(syncUid)}/content", token, null);
        return await response.Content.ReadAsByteArrayAsync();
    }

    private async Task<HttpResponseMessage> SendAsync(HttpMethod method, string path, string? token, HttpContent? content)
    {
        using var request = new HttpRequestMessage(method, $"{BaseUrl}/{path}") { Content = content };
        if (!string.IsNullOrEmpty(token)) request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
        var response = await _http.SendAsync(request);
        if (method == HttpMethod.Delete && response.StatusCode == HttpStatusCode.NotFound) return response;
        if (!response.IsSuccessStatusCode)
        {
            response.Dispose();
            throw new HttpRequestException($"{method} {path}: {(int)response.StatusCode}", null, response.StatusCode);
        }
        return response;
    }
}
