// Stand-in server, written for this repository, for the servers the task app talks to (sign-in,
// account sync, room sharing, rooms, subscriptions, updates), which can't be had here. It answers
// every route of the app's clients under one origin with plain behaviour, keeps everything in
// memory (a restart forgets it all), and is meant for local runs and tests. Start it with
//     dotnet run --project stubs/TaskServer -- --urls http://127.0.0.1:5080
// Routes under /__test/ are for tests only, mapped only when it is started with --test-routes (as
// the tests' ServerFixture does); nothing else changes state behind the clients' backs.
using System.Globalization;
using System.Security.Cryptography;
using System.Text.Json.Nodes;
using TaskServer;

var builder = WebApplication.CreateBuilder(args);
// Names go out as written: the anonymous replies below spell the clients' snake_case names.
builder.Services.ConfigureHttpJsonOptions(o => o.SerializerOptions.PropertyNamingPolicy = null);
// Framework request logs stay quiet so the recovery codes stand out on the console.
builder.Logging.AddFilter("Microsoft.AspNetCore", LogLevel.Warning);
var app = builder.Build();
var state = new ServerState();
var api = app.MapGroup("/api/taskmanager-app");

// ---------------------------------------------------------------- sign-in (/auth)

var auth = api.MapGroup("/auth");

auth.MapPost("/register", async (HttpRequest request) =>
{
    var body = await Json.ReadObjectAsync(request);
    var email = Json.Text(body, "email");
    var password = Json.Text(body, "password");
    if (string.IsNullOrWhiteSpace(email) || string.IsNullOrEmpty(password)) return Json.Error(400, "email and password are required");
    lock (state.Gate)
    {
        if (state.FindByEmail(email) != null) return Json.Error(409, "email already registered");
        var account = state.AddAccount(email, password, Json.Text(body, "name") ?? "", verified: true);
        return Results.Json(new { name = account.Name, access_token = state.IssueToken(account) }, statusCode: 201);
    }
});

auth.MapPost("/login", async (HttpRequest request) =>
{
    var body = await Json.ReadObjectAsync(request);
    var email = Json.Text(body, "email");
    var password = Json.Text(body, "password");
    if (string.IsNullOrWhiteSpace(email) || password is null) return Json.Error(400, "email and password are required");
    lock (state.Gate)
    {
        var account = state.FindByEmail(email);
        if (account is null) return Json.Error(404, "no account for this email");
        if (account.Password != password) return Json.Error(401, "wrong password");
        if (!account.Verified) return Json.Error(403, "account not verified");
        var avatarUrl = account.Avatar is null ? null : $"{request.Scheme}://{request.Host}/api/taskmanager-app/auth/avatar/{account.Id}";
        return Results.Json(new { name = account.Name, avatar_url = avatarUrl, access_token = state.IssueToken(account) });
    }
});

auth.MapPost("/check-email", async (HttpRequest request) =>
{
    var email = Json.Text(await Json.ReadObjectAsync(request), "email");
    if (string.IsNullOrWhiteSpace(email)) return Json.Error(400, "email is required");
    lock (state.Gate) return Results.Json(new { exists = state.FindByEmail(email) != null });
});

auth.MapPost("/recovery", async (HttpRequest request) =>
{
    var email = Json.Text(await Json.ReadObjectAsync(request), "email");
    if (string.IsNullOrWhiteSpace(email)) return Json.Error(400, "email is required");
    lock (state.Gate)
    {
        if (state.FindByEmail(email) is null) return Json.Error(404, "no account for this email");
        var code = RandomNumberGenerator.GetInt32(0, 1_000_000).ToString("D6", CultureInfo.InvariantCulture);
        state.PendingRecoveryCodes[ServerState.EmailKey(email)] = code;
        state.LastRecoveryCodes[ServerState.EmailKey(email)] = code;
        app.Logger.LogInformation("Recovery code for {Email}: {Code}", email.Trim(), code);
        return Results.NoContent();
    }
});

auth.MapPost("/recovery/verify", async (HttpRequest request) =>
{
    var body = await Json.ReadObjectAsync(request);
    var email = Json.Text(body, "email");
    var code = Json.Text(body, "code")?.Trim();
    if (string.IsNullOrWhiteSpace(email) || string.IsNullOrEmpty(code)) return Json.Error(400, "email and code are required");
    lock (state.Gate)
    {
        var account = state.FindByEmail(email);
        var key = ServerState.EmailKey(email);
        if (account is null || !state.PendingRecoveryCodes.TryGetValue(key, out var expected) || expected != code)
        {
            return Json.Error(400, "wrong code");
        }
        state.PendingRecoveryCodes.Remove(key);
        return Results.Json(new { name = account.Name, access_token = state.IssueToken(account) });
    }
});

auth.MapPut("/password", async (HttpRequest request) =>
{
    var password = Json.Text(await Json.ReadObjectAsync(request), "password");
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (string.IsNullOrEmpty(password)) return Json.Error(400, "password is required");
        user.Password = password;
        return Results.NoContent();
    }
});

auth.MapPut("/email", async (HttpRequest request) =>
{
    var email = Json.Text(await Json.ReadObjectAsync(request), "email");
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (string.IsNullOrWhiteSpace(email)) return Json.Error(400, "email is required");
        if (state.FindByEmail(email) is { } other && other.Id != user.Id) return Json.Error(409, "email already registered");
        user.Email = email.Trim();
        return Results.NoContent();
    }
});

auth.MapPut("/name", async (HttpRequest request) =>
{
    var name = Json.Text(await Json.ReadObjectAsync(request), "name");
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (string.IsNullOrWhiteSpace(name)) return Json.Error(400, "name is required");
        user.Name = name.Trim();
        return Results.NoContent();
    }
});

// The uploaded picture, at the address that login gives.
auth.MapGet("/avatar/{id:int}", (int id) =>
{
    lock (state.Gate)
    {
        return state.FindById(id)?.Avatar is { } avatar ? Results.Bytes(avatar, "application/octet-stream") : Json.Error(404, "no picture");
    }
});

auth.MapPost("/avatar", async (HttpRequest request) =>
{
    lock (state.Gate)
    {
        if (state.UserOf(request) is null) return Results.Unauthorized();
    }
    var file = request.HasFormContentType ? (await request.ReadFormAsync()).Files.GetFile("avatar") : null;
    if (file is null) return Json.Error(400, "multipart field \"avatar\" is required");
    using var bytes = new MemoryStream();
    await file.CopyToAsync(bytes);
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        user.Avatar = bytes.ToArray();
        return Results.NoContent();
    }
});

// ---------------------------------------------------------------- account sync (/data)

var data = api.MapGroup("/data");

// Null when the caller may go on; else the answer (401 without a valid token, 404 for an unknown resource).
IResult? Refuse(HttpRequest request, string resource, out Account user)
{
    var found = state.UserOf(request);
    user = found!;
    if (found is null) return Results.Unauthorized();
    return ServerState.Resources.Contains(resource) ? null : Json.Error(404, $"unknown resource {resource}");
}

// Sets the server's own fields on a row about to be stored.
JsonObject Stamp(JsonObject row, int user, string resource, string id)
{
    Json.Set(row, "id", id);
    Json.Set(row, "updatedAt", JsonValue.Create(DateTime.UtcNow));
    if (state.Contents.ContainsKey((user, resource, id))) Json.Set(row, "contentUploaded", true);
    return row;
}

async Task<IResult> CreateRowAsync(string resource, HttpRequest request)
{
    var row = await Json.ReadObjectAsync(request);
    lock (state.Gate)
    {
        if (Refuse(request, resource, out var user) is { } refusal) return refusal;
        var id = Json.Text(row, "id");
        if (row is null || string.IsNullOrEmpty(id)) return Json.Error(400, "a JSON object with an id is required");
        var rows = state.RowsOf(user.Id, resource);
        if (rows.ContainsKey(id)) return Json.Error(409, $"{resource}/{id} already exists");
        rows[id] = Stamp(row, user.Id, resource, id);
        return Results.Json(row.DeepClone(), statusCode: 201);
    }
}

data.MapGet("/{resource}", (string resource, HttpRequest request) =>
{
    lock (state.Gate)
    {
        if (Refuse(request, resource, out var user) is { } refusal) return refusal;
        return Results.Json(new JsonArray(state.RowsOf(user.Id, resource).Values.Select(r => r.DeepClone()).ToArray()));
    }
});

data.MapPost("/{resource}", CreateRowAsync);
data.MapPost("/{resource}/insert", CreateRowAsync);

data.MapPut("/{resource}", async (string resource, HttpRequest request) =>
{
    var row = await Json.ReadObjectAsync(request);
    lock (state.Gate)
    {
        if (Refuse(request, resource, out var user) is { } refusal) return refusal;
        var id = Json.Text(row, "id");
        if (row is null || string.IsNullOrEmpty(id)) return Json.Error(400, "a JSON object with an id is required");
        state.RowsOf(user.Id, resource)[id] = Stamp(row, user.Id, resource, id);
        return Results.Json(row.DeepClone());
    }
});

data.MapPut("/{resource}/{uid}", async (string resource, HttpRequest request) =>
{
    var uid = Json.RawSegment(request, 0);
    var row = await Json.ReadObjectAsync(request);
    lock (state.Gate)
    {
        if (Refuse(request, resource, out var user) is { } refusal) return refusal;
        if (row is null) return Json.Error(400, "a JSON object is required");
        // An update stores the row even when it is gone: a row restored from the trash is sent
        // again as an update, since it was synced before.
        state.RowsOf(user.Id, resource)[uid] = Stamp(row, user.Id, resource, uid);
        return Results.Json(row.DeepClone());
    }
});

data.MapDelete("/{resource}/{uid}", (string resource, HttpRequest request) =>
{
    var uid = Json.RawSegment(request, 0);
    lock (state.Gate)
    {
        if (Refuse(request, resource, out var user) is { } refusal) return refusal;
        if (!state.RowsOf(user.Id, resource).Remove(uid)) return Json.Error(404, $"{resource}/{uid} not found");
        state.Contents.Remove((user.Id, resource, uid));
        return Results.NoContent();
    }
});

data.MapPut("/{resource}/{uid}/content", async (string resource, HttpRequest request) =>
{
    var uid = Json.RawSegment(request, 1);
    using var bytes = new MemoryStream();
    await request.Body.CopyToAsync(bytes);
    lock (state.Gate)
    {
        if (Refuse(request, resource, out var user) is { } refusal) return refusal;
        if (!state.RowsOf(user.Id, resource).TryGetValue(uid, out var row)) return Json.Error(404, $"{resource}/{uid} not found");
        state.Contents[(user.Id, resource, uid)] = bytes.ToArray();
        Stamp(row, user.Id, resource, uid);
        return Results.NoContent();
    }
});

data.MapGet("/{resource}/{uid}/content", (string resource, HttpRequest request) =>
{
    var uid = Json.RawSegment(request, 1);
    lock (state.Gate)
    {
        if (Refuse(request, resource, out var user) is { } refusal) return refusal;
        return state.Contents.TryGetValue((user.Id, resource, uid), out var bytes)
            ? Results.Bytes(bytes, "application/octet-stream")
            : Json.Error(404, $"no content for {resource}/{uid}");
    }
});

// ---------------------------------------------------------------- room sharing (/sync)

var sync = api.MapGroup("/sync");

// Adds the row, or replaces the one with the same remote_id in the same room_code.
async Task<IResult> UpsertSharedAsync(List<JsonObject> list, HttpRequest request)
{
    var row = await Json.ReadObjectAsync(request);
    var remoteId = Json.Text(row, "remote_id");
    var roomCode = Json.Text(row, "room_code");
    if (row is null || string.IsNullOrEmpty(remoteId) || string.IsNullOrEmpty(roomCode)) return Json.Error(400, "remote_id and room_code are required");
    lock (state.Gate)
    {
        var index = list.FindIndex(r => Json.Text(r, "remote_id") == remoteId && Json.Text(r, "room_code") == roomCode);
        if (index >= 0) list[index] = row;
        else list.Add(row);
        return Results.Json(row.DeepClone());
    }
}

IResult ListShared(List<JsonObject> list, Func<JsonObject, bool> match)
{
    lock (state.Gate) return Results.Json(new JsonArray(list.Where(match).Select(r => r.DeepClone()).ToArray()));
}

// Removes every row with this remote_id, whatever its room; 404 when there is none.
IResult DeleteShared(List<JsonObject> list, string remoteId)
{
    lock (state.Gate)
    {
        return list.RemoveAll(r => Json.Text(r, "remote_id") == remoteId) > 0 ? Results.NoContent() : Json.Error(404, $"{remoteId} not found");
    }
}

sync.MapPost("/tasks", (HttpRequest request) => UpsertSharedAsync(state.SharedTasks, request));
sync.MapGet("/tasks", (string? room_code) => room_code is null
    ? Json.Error(400, "room_code is required")
    : ListShared(state.SharedTasks, r => Json.Text(r, "room_code") == room_code));
sync.MapDelete("/tasks/{remoteId}", (HttpRequest request) => DeleteShared(state.SharedTasks, Json.RawSegment(request, 0)));

sync.MapPost("/projects", (HttpRequest request) => UpsertSharedAsync(state.SharedProjects, request));
sync.MapGet("/projects", (string? room_code) => room_code is null
    ? Json.Error(400, "room_code is required")
    : ListShared(state.SharedProjects, r => Json.Text(r, "room_code") == room_code));
sync.MapDelete("/projects/{remoteId}", (HttpRequest request) => DeleteShared(state.SharedProjects, Json.RawSegment(request, 0)));

sync.MapPost("/task-history", async (HttpRequest request) =>
{
    var row = await Json.ReadObjectAsync(request);
    if (row is null || string.IsNullOrEmpty(Json.Text(row, "remote_id"))) return Json.Error(400, "remote_id is required");
    lock (state.Gate) state.TaskHistory.Add(row);
    return Results.Json(row.DeepClone(), statusCode: 201);
});
sync.MapGet("/task-history", (string? remote_id) => remote_id is null
    ? Json.Error(400, "remote_id is required")
    : ListShared(state.TaskHistory, r => Json.Text(r, "remote_id") == remote_id));

sync.MapPost("/task-entries", (HttpRequest request) => UpsertSharedAsync(state.TaskEntries, request));
sync.MapGet("/task-entries", (string? remote_task_id, string? room_code) => remote_task_id is null || room_code is null
    ? Json.Error(400, "remote_task_id and room_code are required")
    : ListShared(state.TaskEntries, r => Json.Text(r, "remote_task_id") == remote_task_id && Json.Text(r, "room_code") == room_code));
sync.MapPatch("/task-entries/{remoteId}", async (HttpRequest request) =>
{
    var remoteId = Json.RawSegment(request, 0);
    var body = await Json.ReadObjectAsync(request);
    var content = Json.Text(body, "ContentXaml") ?? Json.Text(body, "content_xaml");
    if (content is null) return Json.Error(400, "ContentXaml is required");
    lock (state.Gate)
    {
        var rows = state.TaskEntries.Where(r => Json.Text(r, "remote_id") == remoteId).ToList();
        if (rows.Count == 0) return Json.Error(404, $"{remoteId} not found");
        foreach (var row in rows) Json.Set(row, "content_xaml", content);
        return Results.NoContent();
    }
});
sync.MapDelete("/task-entries/{remoteId}", (HttpRequest request) => DeleteShared(state.TaskEntries, Json.RawSegment(request, 0)));

// ---------------------------------------------------------------- rooms (/sync/rooms)

var rooms = sync.MapGroup("/rooms");

IResult Reason(string reason) => Results.Json(new { reason }, statusCode: 403);

IResult StatusOf(Room room, Account user) => Results.Json(new
{
    is_owner = room.OwnerId == user.Id,
    owner_name = state.FindById(room.OwnerId)?.Name,
    member_count = room.Members.Count
});

rooms.MapPost("/join", async (HttpRequest request) =>
{
    var code = Json.Text(await Json.ReadObjectAsync(request), "room_code");
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (string.IsNullOrWhiteSpace(code)) return Json.Error(400, "room_code is required");
        if (!state.Rooms.TryGetValue(code, out var room))
        {
            room = new Room { Code = code, OwnerId = user.Id };
            room.Members.Add(user.Id);
            state.Rooms[code] = room;
        }
        else if (room.Removed.Contains(user.Id)) return Reason("removed");
        else if (!room.Members.Contains(user.Id)) room.Members.Add(user.Id);
        return StatusOf(room, user);
    }
});

rooms.MapGet("/status", (string? room_code, HttpRequest request) =>
{
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (room_code is null) return Json.Error(400, "room_code is required");
        if (!state.Rooms.TryGetValue(room_code, out var room)) return Reason("not_member");
        if (room.Removed.Contains(user.Id)) return Reason("removed");
        return room.Members.Contains(user.Id) ? StatusOf(room, user) : Reason("not_member");
    }
});

rooms.MapPost("/leave", async (HttpRequest request) =>
{
    var code = Json.Text(await Json.ReadObjectAsync(request), "room_code");
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (string.IsNullOrWhiteSpace(code)) return Json.Error(400, "room_code is required");
        if (!state.Rooms.TryGetValue(code, out var room) || !room.Members.Contains(user.Id)) return Reason("not_member");
        // The owner leaving closes the room; anyone else just leaves it and may join again.
        if (room.OwnerId == user.Id) state.Rooms.Remove(code);
        else room.Members.Remove(user.Id);
        return Results.NoContent();
    }
});

rooms.MapGet("/members", (string? room_code, HttpRequest request) =>
{
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (room_code is null) return Json.Error(400, "room_code is required");
        if (!state.Rooms.TryGetValue(room_code, out var room) || room.OwnerId != user.Id) return Reason("not_owner");
        // The owner's own list: everyone in the room but the owner.
        return Results.Json(room.Members.Where(id => id != room.OwnerId)
            .Select(id => new { id, name = state.FindById(id)?.Name ?? "" }).ToList());
    }
});

rooms.MapDelete("/members/{id:int}", (int id, string? room_code, HttpRequest request) =>
{
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (room_code is null) return Json.Error(400, "room_code is required");
        if (!state.Rooms.TryGetValue(room_code, out var room) || room.OwnerId != user.Id) return Reason("not_owner");
        if (id == room.OwnerId) return Json.Error(400, "the owner can't remove themselves");
        if (!room.Members.Remove(id)) return Json.Error(404, $"user {id} is not a member");
        room.Removed.Add(id);
        return Results.NoContent();
    }
});

// ---------------------------------------------------------------- room chat (/sync/notes)

// The room when the caller is one of its members; null otherwise.
Room? MemberRoom(Account user, string? code) =>
    code != null && state.Rooms.TryGetValue(code, out var room) && room.Members.Contains(user.Id) ? room : null;

// The message with this id in a room the caller is in, with that room; null when there is none.
(Room Room, RoomNote Note)? FindNote(Account user, string? id)
{
    foreach (var room in state.Rooms.Values.Where(r => r.Members.Contains(user.Id)))
    {
        if (room.Notes.Find(n => Json.Text(n.Row, "id") == id) is { } note) return (room, note);
    }
    return null;
}

sync.MapGet("/notes", (string? room_code, HttpRequest request) =>
{
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (MemberRoom(user, room_code) is not { } room) return Reason("not_member");
        return Results.Json(new JsonArray(room.Notes.Select(n => n.Row.DeepClone()).ToArray()));
    }
});

sync.MapPost("/notes", async (HttpRequest request) =>
{
    var row = await Json.ReadObjectAsync(request);
    if (row is null || string.IsNullOrEmpty(Json.Text(row, "id"))) return Json.Error(400, "id is required");
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (MemberRoom(user, Json.Text(row, "room_code")) is not { } room) return Reason("not_member");
        room.Notes.Add(new RoomNote(user.Id, row));
        return Results.Json(row.DeepClone(), statusCode: 201);
    }
});

// Only the sender changes his message (an edit, or the deleted marker) or deletes it for good.
sync.MapPatch("/notes/{id}", async (HttpRequest request) =>
{
    var id = Json.RawSegment(request, 0);
    var content = Json.Text(await Json.ReadObjectAsync(request), "content");
    if (content is null) return Json.Error(400, "content is required");
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (FindNote(user, id) is not { } found || found.Note.SenderId != user.Id) return Json.Error(404, $"no message {id} of yours");
        Json.Set(found.Note.Row, "content", content);
        Json.Set(found.Note.Row, "updated_at", JsonValue.Create(DateTime.UtcNow));
        return Results.NoContent();
    }
});

sync.MapDelete("/notes/{id}", (HttpRequest request) =>
{
    var id = Json.RawSegment(request, 0);
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (FindNote(user, id) is not { } found || found.Note.SenderId != user.Id) return Json.Error(404, $"no message {id} of yours");
        found.Room.Notes.Remove(found.Note);
        found.Room.Receipts.RemoveAll(r => Json.Text(r, "note_id") == id);
        return Results.NoContent();
    }
});

sync.MapPost("/notes/receipts", async (HttpRequest request) =>
{
    var row = await Json.ReadObjectAsync(request);
    var noteId = Json.Text(row, "note_id");
    var reader = Json.Text(row, "reader_name");
    if (row is null || string.IsNullOrEmpty(noteId) || string.IsNullOrEmpty(reader)) return Json.Error(400, "note_id and reader_name are required");
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (FindNote(user, noteId) is not { } found) return Json.Error(404, $"no message {noteId}");
        var receipts = found.Room.Receipts;
        var index = receipts.FindIndex(r => Json.Text(r, "note_id") == noteId && Json.Text(r, "reader_name") == reader);
        // A message once read stays read.
        if (index < 0) receipts.Add(row);
        else if (Json.Text(receipts[index], "status") != "read") receipts[index] = row;
        return Results.NoContent();
    }
});

// The receipts of the caller's own messages in the room.
sync.MapGet("/notes/receipts", (string? room_code, HttpRequest request) =>
{
    lock (state.Gate)
    {
        if (state.UserOf(request) is not { } user) return Results.Unauthorized();
        if (MemberRoom(user, room_code) is not { } room) return Reason("not_member");
        var own = room.Notes.Where(n => n.SenderId == user.Id).Select(n => Json.Text(n.Row, "id")).ToHashSet();
        return Results.Json(new JsonArray(room.Receipts.Where(r => own.Contains(Json.Text(r, "note_id"))).Select(r => r.DeepClone()).ToArray()));
    }
});

// ---------------------------------------------------------------- subscriptions

var plans = new
{
    plans = new[]
    {
        new { id = "standard-monthly", name = "Standard (monthly)", price = "5.00" },
        new { id = "professional-monthly", name = "Professional (monthly)", price = "9.00" }
    },
    payment_methods = new[] { new { name = "Bank transfer (stand-in)", value = "0000-0000-0000" } },
    activation_note = new { body = "Stand-in server: payments are not processed; send a proof and it stays pending." }
};

object SubscriptionStatusOf(string email)
{
    var key = ServerState.EmailKey(email);
    object? proof = state.LatestProofs.TryGetValue(key, out var p) ? new { status = p.Status } : null;
    state.ActiveSubscriptions.TryGetValue(key, out var sub);
    var active = sub != null && (sub.ExpiresAt is null || sub.ExpiresAt > DateTime.UtcNow);
    return new
    {
        active,
        is_frozen = false,
        plan_id = sub?.PlanId,
        state = active ? "active" : "expired",
        expires_at = sub?.ExpiresAt,
        trial_days_left = 0,
        latest_proof = proof
    };
}

IResult Unprocessable(string field, string message) =>
    Results.Json(new { message, errors = new Dictionary<string, string[]> { [field] = [message] } }, statusCode: 422);

api.MapGet("/plans", () => Results.Json(plans));

api.MapPost("/subscription/status", async (HttpRequest request) =>
{
    var email = Json.Text(await Json.ReadObjectAsync(request), "email");
    if (string.IsNullOrWhiteSpace(email)) return Unprocessable("email", "The email field is required.");
    lock (state.Gate) return Results.Json(SubscriptionStatusOf(email));
});

api.MapPost("/subscription/proof", async (HttpRequest request) =>
{
    if (!request.HasFormContentType) return Unprocessable("proof_image", "A multipart form is required.");
    var form = await request.ReadFormAsync();
    string email = form["email"].ToString(), planId = form["plan_id"].ToString();
    var image = form.Files.GetFile("proof_image");
    if (string.IsNullOrWhiteSpace(email)) return Unprocessable("email", "The email field is required.");
    if (plans.plans.All(p => p.id != planId)) return Unprocessable("plan_id", "The selected plan is invalid.");
    if (image is null || image.Length == 0) return Unprocessable("proof_image", "The proof image is required.");
    using var bytes = new MemoryStream();
    await image.CopyToAsync(bytes);
    lock (state.Gate)
    {
        state.LatestProofs[ServerState.EmailKey(email)] =
            new PaymentProof(planId, form["user_name"].ToString(), image.FileName, bytes.ToArray(), "pending");
        return Results.Json(new { message = "Proof received; pending review.", status = "pending" }, statusCode: 201);
    }
});

// ---------------------------------------------------------------- updates

// "2", "2.1", "2.1.0" and "2.1.0.0" all read as the same four-part version.
static Version? ParseVersion(string? text)
{
    if (string.IsNullOrWhiteSpace(text)) return null;
    if (!text.Contains('.')) text += ".0";
    return Version.TryParse(text.Trim(), out var v) && v.Major >= 0
        ? new Version(v.Major, v.Minor, Math.Max(v.Build, 0), Math.Max(v.Revision, 0))
        : null;
}

api.MapGet("/update", (string? current) =>
{
    if (ParseVersion(current) is not { } currentVersion) return Json.Error(400, "current=x.y.z is required");
    lock (state.Gate)
    {
        var newest = state.Updates.Where(u => u.Version > currentVersion).MaxBy(u => u.Version);
        if (newest is null) return Results.Json(new { update_available = false });
        return Results.Json(new
        {
            update_available = true,
            id = newest.Id,
            version = newest.VersionText,
            notes = newest.Notes,
            sha256 = newest.Sha256,
            size = newest.File.LongLength
        });
    }
});

api.MapGet("/update/download/{id:int}", (int id) =>
{
    lock (state.Gate)
    {
        return state.Updates.FirstOrDefault(u => u.Id == id) is { } update
            ? Results.Bytes(update.File, "application/octet-stream")
            : Json.Error(404, $"no update {id}");
    }
});

// ---------------------------------------------------------------- test-only control routes

if (!args.Contains("--test-routes"))
{
    app.Run();
    return;
}

var test = app.MapGroup("/__test");

// {email, plan_id, expires_at?} → the status the app will now read for that email.
test.MapPost("/subscriptions", async (HttpRequest request) =>
{
    var body = await Json.ReadObjectAsync(request);
    var email = Json.Text(body, "email");
    var planId = Json.Text(body, "plan_id");
    var expiresText = Json.Text(body, "expires_at");
    if (string.IsNullOrWhiteSpace(email) || string.IsNullOrWhiteSpace(planId)) return Json.Error(400, "email and plan_id are required");
    DateTime? expiresAt = null;
    if (expiresText != null)
    {
        if (!DateTime.TryParse(expiresText, CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var parsed))
        {
            return Json.Error(400, "expires_at must be an ISO 8601 date-time");
        }
        expiresAt = parsed;
    }
    lock (state.Gate)
    {
        state.ActiveSubscriptions[ServerState.EmailKey(email)] = new ActiveSubscription(planId, expiresAt);
        return Results.Json(SubscriptionStatusOf(email));
    }
});

// {version, notes?, file_base64} → {id, version, sha256, size}.
test.MapPost("/updates", async (HttpRequest request) =>
{
    var body = await Json.ReadObjectAsync(request);
    var versionText = Json.Text(body, "version")?.Trim();
    if (ParseVersion(versionText) is not { } version) return Json.Error(400, "version (x.y.z) is required");
    byte[] file;
    try
    {
        file = Convert.FromBase64String(Json.Text(body, "file_base64") ?? "");
    }
    catch (FormatException)
    {
        return Json.Error(400, "file_base64 must be base64");
    }
    if (file.Length == 0) return Json.Error(400, "file_base64 is required");
    lock (state.Gate)
    {
        var update = new UpdateRelease(state.Updates.Count + 1, version, versionText!, Json.Text(body, "notes"), file,
            Convert.ToHexStringLower(SHA256.HashData(file)));
        state.Updates.Add(update);
        return Results.Json(new { id = update.Id, version = update.VersionText, sha256 = update.Sha256, size = file.LongLength }, statusCode: 201);
    }
});

// {email, password, name?} → {id, email, name, verified: false}; login then answers 403.
test.MapPost("/accounts/unverified", async (HttpRequest request) =>
{
    var body = await Json.ReadObjectAsync(request);
    var email = Json.Text(body, "email");
    var password = Json.Text(body, "password");
    if (string.IsNullOrWhiteSpace(email) || string.IsNullOrEmpty(password)) return Json.Error(400, "email and password are required");
    lock (state.Gate)
    {
        if (state.FindByEmail(email) != null) return Json.Error(409, "email already registered");
        var account = state.AddAccount(email, password, Json.Text(body, "name") ?? "", verified: false);
        return Results.Json(new { id = account.Id, email = account.Email, name = account.Name, verified = false }, statusCode: 201);
    }
});

// ?email= → {email, code}, the last code issued for it (also once used); 404 when none was.
test.MapGet("/recovery-code", (string? email) =>
{
    if (string.IsNullOrWhiteSpace(email)) return Json.Error(400, "email is required");
    lock (state.Gate)
    {
        return state.LastRecoveryCodes.TryGetValue(ServerState.EmailKey(email), out var code)
            ? Results.Json(new { email = email.Trim(), code })
            : Json.Error(404, "no recovery code issued for this email");
    }
});

app.Run();
