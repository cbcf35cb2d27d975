/*
 * Sends bearer-token requests to the rooms HTTP API through one HttpClient, which has a 10-second
 * timeout. Join and status go through SendForStatusAsync, which turns the HTTP reply into a
 * RoomCallOutcome plus an optional RoomStatusDto. Leave, member listing and removal return a bool
 * or a list instead. Each public method checks IsLoggedIn first and returns a login-required,
 * false or empty result without sending anything.
 */
using System;
using System.Collections.Generic;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// Rooms API client. Every call uses the signed-in user's server access token.
/// Calls never throw: they return a <see cref="RoomCallOutcome"/> so the UI can show
/// specific messages (removed / not a member / not the owner …).
/// </summary>
public class RoomSyncService
{
    private const string DefaultBaseUrl = "https://rooms-host.example/api/taskmanager-app/sync/rooms";
    /// <summary>
    /// The default address is passed to ServerAddress.Resolve on every read, so each new request
    /// uses whatever that call returns at that moment.
    /// </summary>
    private static string BaseUrl => ServerAddress.Resolve(DefaultBaseUrl);

    private readonly UserSession _session;
    /// <summary>
    /// A request that hangs past 10 seconds throws, and the callers' catch blocks turn that into a
    /// failure value.
    /// </summary>
    private readonly System.Net.Http.HttpClient _http = new() { Timeout = TimeSpan.FromSeconds(10) };

    public RoomSyncService(UserSession session)
    {
        _session = session;
    }

    public bool IsLoggedIn => !string.IsNullOrEmpty(_session.CurrentUser?.ServerAccessToken);

    private System.Net.Http.HttpRequestMessage Build(System.Net.Http.HttpMethod method, string path, object? body = null)
    {
        var request = new System.Net.Http.HttpRequestMessage(method, BaseUrl + path);
        // The null-forgiving operators depend on the IsLoggedIn check that every public method
        // makes before calling Build.
        var token = _session.CurrentUser!.ServerAccessToken!;
        request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
        request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
        if (body != null)
        {
            // The anonymous objects passed as body serialize with their property names as written,
            // so room_code is the key sent.
            request.Content = new System.Net.Http.StringContent(JsonSerializer.Serialize(body), Encoding.UTF8, "application/json");
        }
        return request;
    }

    public Task<(RoomCallOutcome Outcome, RoomStatusDto? Status)> JoinAsync(string roomCode)
    {
        if (!IsLoggedIn) return Task.FromResult<(RoomCallOutcome, RoomStatusDto?)>((RoomCallOutcome.LoginRequired, null));
        // The room code goes in the JSON body here. StatusAsync sends it escaped in the query
        // string instead.
        return SendForStatusAsync(Build(System.Net.Http.HttpMethod.Post, "/join", new { room_code = roomCode }));
    }

    public Task<(RoomCallOutcome Outcome, RoomStatusDto? Status)> StatusAsync(string roomCode)
    {
        if (!IsLoggedIn) return Task.FromResult<(RoomCallOutcome, RoomStatusDto?)>((RoomCallOutcome.LoginRequired, null));
        return SendForStatusAsync(Build(System.Net.Http.HttpMethod.Get,
            "/status?room_code=" + Uri.EscapeDataString(roomCode)));
    }

    public async Task<bool> LeaveAsync(string roomCode)
    {
        if (!IsLoggedIn) return false;
        try
        {
            using var response = await _http.SendAsync(Build(System.Net.Http.HttpMethod.Post, "/leave",
                new { room_code = roomCode }));
            return response.IsSuccessStatusCode;
        }
        catch
        {
            return false;
        }
    }

    public async Task<List<RoomMemberDto>> GetMembersAsync(string roomCode)
    {
        if (!IsLoggedIn) return new List<RoomMemberDto>();
        try
        {
            using var response = await _http.SendAsync(Build(System.Net.Http.HttpMethod.Get,
                "/members?room_code=" + Uri.EscapeDataString(roomCode)));
            if (!response.IsSuccessStatusCode) return new List<RoomMemberDto>();
            var json = await response.Content.ReadAsStringAsync();
            // A body of literal null deserializes to null and is replaced by an empty list.
            return JsonSerializer.Deserialize<List<RoomMemberDto>>(json) ?? new List<RoomMemberDto>();
        }
        catch
        {
            return new List<RoomMemberDto>();
        }
    }

    public async Task<bool> RemoveMemberAsync(string roomCode, int memberId)
    {
        if (!IsLoggedIn) return false;
        try
        {
            using var response = await _http.SendAsync(Build(System.Net.Http.HttpMethod.Delete,
                $"/members/{memberId}?room_code={Uri.EscapeDataString(roomCode)}"));
            return response.IsSuccessStatusCode;
        }
        catch
        {
            return false;
        }
    }

    /// <summary>
    /// Sends a room request and maps the response to an outcome and, on success, the room status.
    /// </summary>
    private async Task<(RoomCallOutcome Outcome, RoomStatusDto? Status)> SendForStatusAsync(System.Net.Http.HttpRequestMessage request)
    {
        try
        {
            using var response = await _http.SendAsync(request);
            // The body is read before the status code is checked because the 403 branch needs it
            // to find the reason.
            var json = await response.Content.ReadAsStringAsync();

            if (response.IsSuccessStatusCode)
            {
                // A body that deserializes to null still gives Success, with a null status.
                // Invalid JSON throws and ends up in the catch as NetworkError.
                return (RoomCallOutcome.Success, JsonSerializer.Deserialize<RoomStatusDto>(json));
            }

            if (response.StatusCode == System.Net.HttpStatusCode.Unauthorized)
            {
                return (RoomCallOutcome.LoginRequired, null);
            }

            if (response.StatusCode == System.Net.HttpStatusCode.Forbidden)
            {
                // A 403 body that is not valid JSON, or whose root is not an object, throws here
                // and is mapped to NetworkError by the outer catch.
                using var doc = JsonDocument.Parse(json);
                string? reason = doc.RootElement.TryGetProperty("reason", out var r) ? r.GetString() : null;

                // For example, a 403 whose reason is removed maps to Removed. A missing or unknown
                // reason falls through to NetworkError.
                return reason switch
                {
                    "removed" => (RoomCallOutcome.Removed, null),
                    "not_member" => (RoomCallOutcome.NotMember, null),
                    "not_owner" => (RoomCallOutcome.NotOwner, null),
                    _ => (RoomCallOutcome.NetworkError, null),
                };
            }

            // Any other non-success code, such as 404 or 500, is also reported as NetworkError.
            return (RoomCallOutcome.NetworkError, null);
        }
        catch
        {
            return (RoomCallOutcome.NetworkError, null);
        }
    }
}
