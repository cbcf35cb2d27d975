using Microsoft.Data.Sqlite;
using TaskManager.Data;

namespace TaskManager.Services;

public record ActivityEntry(int Id, DateTime At, string Kind, string Title, string? Detail, int? FileId, int? FolderId);

/// <summary>
/// A per-space feed of "what's happening" — a running log of everything a
/// user does with the files: opened, edited, moved, duplicated, converted,
/// imported, exported, and so on.
///
/// Every write funnels through <see cref="Log"/>, so call sites don't carry
/// around formatting. Diagnostics must never break the feature they
/// observe, so all of this is fire-and-forget: a failed insert is swallowed
/// and the log keeps its last good state.
/// </summary>
public class ActivityLogService
{
    /// <summary>Per-user retention. Enough to scroll back a few weeks without
    /// the on-disk footprint becoming a surprise on a long-lived install.</summary>
    private const int KeepPerUser = 500;

    /// <summary>
    /// Set once the table exists. It is read and written only under Gate, so the create statement
    /// runs at most once per process. If it throws, the flag stays false and the next Open tries
    /// again.
    /// </summary>
    private static bool _ready;
    private readonly UserSession _session;

    public ActivityLogService(UserSession session)
    {
        _session = session;
    }

    /// <summary>A raw connection, not the pooled AppDbContext — Log() may be
    /// called while other services are saving, so going anywhere near the
    /// context could be re-entrant. A generous busy_timeout lets this wait out
    /// a concurrent context write instead of failing.</summary>
    private static SqliteConnection Open()
    {
        var cn = new SqliteConnection($"Data Source={AppDbContext.DatabasePath}");
        cn.Open();
        using (var pragma = cn.CreateCommand())
        {
            // 5000 ms: while another writer holds the database lock, this connection waits up to
            // five seconds before a command errors.
            pragma.CommandText = "PRAGMA busy_timeout = 5000";
            pragma.ExecuteNonQuery();
        }

        // Lazily create the table if an update shipped code before its migration.
        lock (Gate)
        {
            // Skipped after the first success, but every connection still gets its own
            // busy_timeout above.
            if (_ready) return cn;
            using var cmd = cn.CreateCommand();
            cmd.CommandText = """
                CREATE TABLE IF NOT EXISTS FolderActivities (
                    Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                    UserId INTEGER NOT NULL,
                    At TEXT NOT NULL,
                    Kind TEXT NOT NULL,
                    Title TEXT NOT NULL,
                    Detail TEXT NULL,
                    FileId INTEGER NULL,
                    FolderId INTEGER NULL
                )
                """;
            cmd.ExecuteNonQuery();
            _ready = true;
        }
        return cn;
    }

    /// <summary>Record one activity. No-op when nobody's signed in.</summary>
    public void Log(string kind, string title, string? detail = null,
        int? fileId = null, int? folderId = null)
    {
        // Read on each call, so each row carries whoever is signed in at that moment.
        var user = _session.CurrentUser;
        if (user == null) return;
        try
        {
            using var cn = Open();
            using var cmd = cn.CreateCommand();
            cmd.CommandText = """
                INSERT INTO FolderActivities (UserId, At, Kind, Title, Detail, FileId, FolderId)
                VALUES ($u, $at, $k, $t, $d, $f, $fo)
                """;
            cmd.Parameters.AddWithValue("$u", user.Id);
            // The round-trip "o" format keeps the offset so GetRecent's DateTime.Parse can read it
            // back. Ordering uses Id, never this text.
            cmd.Parameters.AddWithValue("$at", DateTime.Now.ToString("o"));
            cmd.Parameters.AddWithValue("$k", kind);
            cmd.Parameters.AddWithValue("$t", title);
            // Optional values are bound as DBNull.Value so the column stores SQL NULL.
            cmd.Parameters.AddWithValue("$d", (object?)detail ?? DBNull.Value);
            cmd.Parameters.AddWithValue("$f", (object?)fileId ?? DBNull.Value);
            cmd.Parameters.AddWithValue("$fo", (object?)folderId ?? DBNull.Value);
            cmd.ExecuteNonQuery();

            // Cheap retention sweep: trim this user's oldest rows beyond the cap.
            using var trim = cn.CreateCommand();
            // Keeps only this user's newest 500 rows by Id. For example, the 501st insert deletes
            // that user's single oldest row. Other users' rows are never touched.
            trim.CommandText = """
                DELETE FROM FolderActivities WHERE UserId = $u AND Id NOT IN (
                    SELECT Id FROM FolderActivities WHERE UserId = $u
                    ORDER BY Id DESC LIMIT $n)
                """;
            trim.Parameters.AddWithValue("$u", user.Id);
            trim.Parameters.AddWithValue("$n", KeepPerUser);
            trim.ExecuteNonQuery();
        }
        catch
        {
            /* diagnostics never break the feature */
        }
    }

    /// <summary>The most recent activity, newest first.</summary>
    public List<ActivityEntry> GetRecent(int limit = 200)
    {
        // On any failure the rows read so far are returned, so a caller can get a partial list
        // rather than an exception.
        var list = new List<ActivityEntry>();
        var user = _session.CurrentUser;
        if (user == null) return list;
        try
        {
            using var cn = Open();
            using var cmd = cn.CreateCommand();
            cmd.CommandText = """
                SELECT Id, At, Kind, Title, Detail, FileId, FolderId
                FROM FolderActivities
                WHERE UserId = $u
                ORDER BY Id DESC
                LIMIT $n
                """;
            cmd.Parameters.AddWithValue("$u", user.Id);
            cmd.Parameters.AddWithValue("$n", limit);
            using var r = cmd.ExecuteReader();
            while (r.Read())
                list.Add(new ActivityEntry(
                    r.GetInt32(0),
                    DateTime.Parse(r.GetString(1)),
                    r.GetString(2),
                    r.GetString(3),
                    r.IsDBNull(4) ? null : r.GetString(4),
                    r.IsDBNull(5) ? null : r.GetInt32(5),
                    r.IsDBNull(6) ? null : r.GetInt32(6)));
        }
        catch
        {
        }
        return list;
    }

    /// <summary>The most recently touched file ids (opened/added/edited),
    /// distinct, newest first — for the dashboard's "recent".</summary>
    public List<int> RecentFileIds(int limit)
    {
        var ids = new List<int>();
        var user = _session.CurrentUser;
        if (user == null) return ids;
        try
        {
            using var cn = Open();
            using var cmd = cn.CreateCommand();
            // GROUP BY with ORDER BY MAX(Id) collapses repeats. A file opened three times appears
            // once, ranked by its latest matching row. Only the four listed kinds count.
            cmd.CommandText = """
                SELECT FileId FROM FolderActivities
                WHERE UserId = $u AND FileId IS NOT NULL
                  AND Kind IN ('opened','added','edited','linked')
                GROUP BY FileId
                ORDER BY MAX(Id) DESC
                LIMIT $n
                """;
            cmd.Parameters.AddWithValue("$u", user.Id);
            cmd.Parameters.AddWithValue("$n", limit);
            using var r = cmd.ExecuteReader();
            while (r.Read()) ids.Add(r.GetInt32(0));
        }
        catch
        {
        }
        return ids;
    }

    /// <summary>
    /// Static like _ready, so every instance shares one creation check.
    /// </summary>
    private static readonly object Gate = new();
}
