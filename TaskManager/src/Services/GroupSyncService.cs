/*
 * Client for a REST sync endpoint that shares tasks, projects, task entries, task history and
 * chat-style notes within a room. Every request follows the same steps: build it against BaseUrl,
 * ask for JSON, add a bearer token from the current session when there is one, send it, and throw
 * on any non-success status. Static ToDto and ApplyTo pairs convert local TaskItem and Project
 * models to and from the wire DTOs, and the outgoing side stamps UTC edit times.
 */
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using TaskManager.Models;

namespace TaskManager.Services;

public class GroupSyncService
{
    private const string DefaultBaseUrl = "https://sync.example/api/taskmanager-app/sync";
    /// <summary>
    /// Expression-bodied, so ServerAddress.Resolve runs again on every request instead of once, and
    /// the address can differ between calls.
    /// </summary>
    private static string BaseUrl => ServerAddress.Resolve(DefaultBaseUrl);
    private readonly HttpClient _http = new();
    private readonly UserSession _session;

    public GroupSyncService(UserSession session) => _session = session;

    /// <summary>
    /// Adds the bearer token only when the current user has a non-empty one; with no user or no
    /// token the request is sent without an Authorization header.
    /// </summary>
    private void Authorize(HttpRequestMessage request)
    {
        request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
        var token = _session.CurrentUser?.ServerAccessToken;
        if (!string.IsNullOrEmpty(token))
        {
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
        }
    }

    /// <summary>
    /// Uses the default JsonSerializer options, so property names go out exactly as declared on the
    /// payload type, and a non-2xx reply surfaces as an HttpRequestException.
    /// </summary>
    private async Task PostAsync(string path, object payload)
    {
        var json = JsonSerializer.Serialize(payload);
        using var request = new HttpRequestMessage(HttpMethod.Post, BaseUrl + path)
        {
            Content = new StringContent(json, Encoding.UTF8, "application/json")
        };
        Authorize(request);
        using var response = await _http.SendAsync(request);
        response.EnsureSuccessStatusCode();
    }

    private async Task PatchAsync(string path, object payload)
    {
        var json = JsonSerializer.Serialize(payload);
        using var request = new HttpRequestMessage(HttpMethod.Patch, BaseUrl + path)
        {
            Content = new StringContent(json, Encoding.UTF8, "application/json")
        };
        Authorize(request);
        using var response = await _http.SendAsync(request);
        response.EnsureSuccessStatusCode();
    }

    private async Task DeleteAsync(string path)
    {
        using var request = new HttpRequestMessage(HttpMethod.Delete, BaseUrl + path);
        Authorize(request);
        using var response = await _http.SendAsync(request);
        response.EnsureSuccessStatusCode();
    }

    /// <summary>
    /// The room code is escaped into the query, so "a b&amp;c" is sent as room_code=a%20b%26c. A
    /// JSON body of null deserializes to null and is replaced by an empty list.
    /// </summary>
    private async Task<List<T>> GetAsync<T>(string path, string roomCode)
    {
        using var request = new HttpRequestMessage(
            HttpMethod.Get, $"{BaseUrl}{path}?room_code={Uri.EscapeDataString(roomCode)}");
        Authorize(request);
        using var response = await _http.SendAsync(request);
        response.EnsureSuccessStatusCode();
        var json = await response.Content.ReadAsStringAsync();
        return JsonSerializer.Deserialize<List<T>>(json) ?? new();
    }

    public Task PushTaskAsync(RemoteTaskDto dto) => PostAsync("/tasks", dto);

    /// <summary>
    /// Ids become path segments, so escaping stops a slash or question mark inside an id from
    /// changing the route.
    /// </summary>
    public Task DeleteTaskAsync(string remoteId) => DeleteAsync($"/tasks/{Uri.EscapeDataString(remoteId)}");

    public Task<List<RemoteTaskDto>> GetTasksAsync(string roomCode) => GetAsync<RemoteTaskDto>("/tasks", roomCode);

    public Task PushProjectAsync(RemoteProjectDto dto) => PostAsync("/projects", dto);

    public Task DeleteProjectAsync(string remoteId) => DeleteAsync($"/projects/{Uri.EscapeDataString(remoteId)}");

    public Task<List<RemoteProjectDto>> GetProjectsAsync(string roomCode) => GetAsync<RemoteProjectDto>("/projects", roomCode);

    public Task<List<SharedNote>> GetNotesAsync(string roomCode) => GetAsync<SharedNote>("/notes", roomCode);

    public Task SendNoteAsync(SharedNote note) => PostAsync("/notes", note);

    /// <summary>Edits an own message; a delete that leaves its trace sends <see cref="ChatMessage.DeletedMarker"/>.</summary>
    public Task UpdateNoteAsync(string noteId, string content) =>
        PatchAsync($"/notes/{Uri.EscapeDataString(noteId)}", new { content });

    public Task DeleteNoteAsync(string noteId) => DeleteAsync($"/notes/{Uri.EscapeDataString(noteId)}");

    /// <summary>Status is "delivered" or "read"; UpdatedAt is the client's UTC now.</summary>
    public Task SendNoteReceiptAsync(string noteId, string readerName, string status) =>
        PostAsync("/notes/receipts", new NoteReceipt { NoteId = noteId, ReaderName = readerName, Status = status, UpdatedAt = DateTime.UtcNow });

    /// <summary>The receipts that others sent for the caller's own messages in the room.</summary>
    public Task<List<NoteReceipt>> GetNoteReceiptsAsync(string roomCode) => GetAsync<NoteReceipt>("/notes/receipts", roomCode);

    /// <summary>The furthest any reader got with the message: read, else delivered, else only sent.</summary>
    public static MessageDeliveryStatus StatusOf(string noteId, IEnumerable<NoteReceipt> receipts) => receipts
        .Where(r => r.NoteId == noteId)
        .Select(r => r.Status == "read" ? MessageDeliveryStatus.Read : MessageDeliveryStatus.Delivered)
        .DefaultIfEmpty(MessageDeliveryStatus.Sent).Max();

    /// <summary>
    /// EditedAt is this machine's UTC clock at the moment of the call.
    /// </summary>
    public Task PushTaskHistoryAsync(string remoteId, string editorName, string actionDescription) =>
        PostAsync("/task-history", new TaskHistoryEntryDto
        {
            RemoteId = remoteId,
            EditorName = editorName,
            EditedAt = DateTime.UtcNow,
            ActionDescription = actionDescription
        });

    /// <summary>
    /// History is looked up by the task's remote id alone, with no room code, so this method builds
    /// its own query instead of using GetAsync.
    /// </summary>
    public async Task<List<TaskHistoryEntryDto>> GetTaskHistoryAsync(string remoteId)
    {
        var url = $"{BaseUrl}/task-history?remote_id={Uri.EscapeDataString(remoteId)}";
        using var request = new HttpRequestMessage(HttpMethod.Get, url);
        Authorize(request);
        using var response = await _http.SendAsync(request);
        response.EnsureSuccessStatusCode();
        var json = await response.Content.ReadAsStringAsync();
        return JsonSerializer.Deserialize<List<TaskHistoryEntryDto>>(json) ?? new();
    }

    /// <summary>
    /// OwnerName keeps the task's existing owner and falls back to the editor only when it is
    /// blank, so the first push claims the task for the editor. Enums are sent as integers, and the
    /// project is sent by name only.
    /// </summary>
    public static RemoteTaskDto ToDto(TaskItem task, string roomCode, string editorName) => new()
    {
        RemoteId = task.RemoteId,
        RoomCode = roomCode,
        OwnerName = string.IsNullOrWhiteSpace(task.OwnerName) ? editorName : task.OwnerName!,
        Title = task.Title,
        Description = task.Description,
        DueDate = task.DueDate,
        Priority = (int)task.Priority,
        Status = (int)task.Status,
        IsCompleted = task.IsCompleted,
        ProjectName = task.Project?.Name,
        LastEditedBy = editorName,
        LastEditedAt = DateTime.UtcNow,
        UpdatedAt = DateTime.UtcNow
    };

    /// <summary>
    /// Overwrites the local task with the server copy. The integer fields are cast straight back to
    /// TaskPriority and TaskState. The project becomes a new Project that carries only the name, or
    /// null when the name is empty. IsCompleted is not assigned.
    /// </summary>
    public static void ApplyTo(RemoteTaskDto dto, TaskItem task)
    {
        task.RemoteId = dto.RemoteId;
        task.OwnerName = dto.OwnerName;
        task.LastEditedBy = dto.LastEditedBy;
        task.LastEditedAt = dto.LastEditedAt;
        task.Title = dto.Title;
        task.Description = dto.Description;
        task.DueDate = dto.DueDate;
        task.Priority = (TaskPriority)dto.Priority;
        task.Status = (TaskState)dto.Status;
        task.Project = string.IsNullOrEmpty(dto.ProjectName) ? null : new Project { Name = dto.ProjectName! };
    }

    public Task PushTaskEntryAsync(TaskEntryDto dto) => PostAsync("/task-entries", dto);

    /// <summary>
    /// Entries are scoped by both the task's remote id and the room, and each value is escaped
    /// separately.
    /// </summary>
    public async Task<List<TaskEntryDto>> GetTaskEntriesAsync(string remoteTaskId, string roomCode)
    {
        var url = $"{BaseUrl}/task-entries?remote_task_id={Uri.EscapeDataString(remoteTaskId)}&room_code={Uri.EscapeDataString(roomCode)}";
        using var request = new HttpRequestMessage(HttpMethod.Get, url);
        Authorize(request);
        using var response = await _http.SendAsync(request);
        response.EnsureSuccessStatusCode();
        return JsonSerializer.Deserialize<List<TaskEntryDto>>(await response.Content.ReadAsStringAsync()) ?? new();
    }

    /// <summary>
    /// Only the content is patched; the anonymous object serializes as a single ContentXaml
    /// property.
    /// </summary>
    public Task UpdateTaskEntryAsync(string remoteId, string contentXaml) =>
        PatchAsync($"/task-entries/{Uri.EscapeDataString(remoteId)}", new { ContentXaml = contentXaml });

    public Task DeleteTaskEntryAsync(string remoteId) =>
        DeleteAsync($"/task-entries/{Uri.EscapeDataString(remoteId)}");

    /// <summary>
    /// Unlike the task overload, the owner always comes from the caller and not from the project.
    /// </summary>
    public static RemoteProjectDto ToDto(Project project, string roomCode, string ownerName) => new()
    {
        RemoteId = project.RemoteId,
        RoomCode = roomCode,
        OwnerName = ownerName,
        Name = project.Name,
        Description = project.Description,
        Color = project.Color,
        Deadline = project.Deadline,
        UpdatedAt = DateTime.UtcNow
    };

    public static void ApplyTo(RemoteProjectDto dto, Project project)
    {
        project.RemoteId = dto.RemoteId;
        project.OwnerName = dto.OwnerName;
        project.Name = dto.Name;
        project.Description = dto.Description;
        project.Color = dto.Color;
        project.Deadline = dto.Deadline;
    }
}
