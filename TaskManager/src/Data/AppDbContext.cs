using System.IO;
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using TaskManager.Models;

namespace TaskManager.Data;

public class AppDbContext : DbContext
{
    /// <summary>
    /// OnConfiguring reads this every time a context is built, so a new path must be set before the
    /// next context is created. Contexts already configured keep the old file.
    /// </summary>
    public static string DatabasePath { get; set; } = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "TaskManager", "tasks.db");

    public DbSet<TaskItem> Tasks => Set<TaskItem>();
    public DbSet<SubTask> SubTasks => Set<SubTask>();
    public DbSet<Project> Projects => Set<Project>();
    public DbSet<User> Users => Set<User>();
    public DbSet<StickyNote> StickyNotes => Set<StickyNote>();
    public DbSet<Folder> Folders => Set<Folder>();
    public DbSet<AiConversation> AiConversations => Set<AiConversation>();
    public DbSet<Appointment> Appointments => Set<Appointment>();
    public DbSet<Alarm> Alarms => Set<Alarm>();
    public DbSet<TimeEntry> TimeEntries => Set<TimeEntry>();
    public DbSet<PausedTimeSession> PausedTimeSessions => Set<PausedTimeSession>();
    public DbSet<FolderFile> FolderFiles => Set<FolderFile>();
    public DbSet<TrashEntry> TrashEntries => Set<TrashEntry>();
    public DbSet<SyncDeleteOutbox> SyncDeleteOutbox => Set<SyncDeleteOutbox>();
    public DbSet<TaskContentEntry> TaskContentEntries => Set<TaskContentEntry>();

    protected override void OnConfiguring(DbContextOptionsBuilder optionsBuilder)
    {
        // This does nothing when the folder already exists. It guarantees SQLite can create the
        // file on first run.
        Directory.CreateDirectory(Path.GetDirectoryName(DatabasePath)!);
        optionsBuilder.UseSqlite($"Data Source={DatabasePath}");
    }

    /// <summary>Like SaveChangesAsync, but tolerant of the SQLite file being swapped by a full backup Restore.
    /// Concurrency conflicts are reconciled against the current database values and written again; other database
    /// errors and temporary locks are retried before failing.</summary>
    public async Task SaveChangesResilientlyAsync()
    {
        // Three attempts in total, so a save is retried at most twice before the last exception
        // propagates to the caller.
        const int maxAttempts = 3;
        for (var attempt = 1; ; attempt++)
        {
            // This runs inside the loop so every attempt re-flags entries for sync. A retried save
            // then still sends changed syncables with SyncDirty set.
            MarkChangedSyncablesDirty();
            try
            {
                await SaveChangesAsync();
                return;
            }
            catch (DbUpdateConcurrencyException ex)
            {
                if (attempt >= maxAttempts) throw;
                foreach (var entry in ex.Entries)
                {
                    // A null result means the row no longer exists in the database, so the entry
                    // is dropped rather than retried. Otherwise the original values are reset to
                    // what is stored now. The next attempt then passes the concurrency check and
                    // overwrites with the in-memory values.
                    var dbValues = await entry.GetDatabaseValuesAsync();
                    if (dbValues == null) entry.State = EntityState.Detached;
                    else entry.OriginalValues.SetValues(dbValues);
                }
            }
            catch (Exception ex) when (ex is DbUpdateException || IsTemporarySqliteLock(ex))
            {
                // A backup Restore may briefly replace the SQLite file. Wait for the new file to become usable, then
                // retry the same changes. A write that still fails on the last attempt is detached, so that later
                // saves don't repeat it, and its error reaches the caller.
                if (attempt >= maxAttempts)
                {
                    foreach (var entry in ChangeTracker.Entries()
                                 .Where(e => e.State is EntityState.Added or EntityState.Modified or EntityState.Deleted)
                                 .ToList())
                        entry.State = EntityState.Detached;
                    throw;
                }
                // The wait grows linearly: 250 ms after the first failure and 500 ms after the
                // second.
                await Task.Delay(attempt * 250);
            }
        }
    }

    /// <summary>Flags a row for the next push. The flag is written even when this context still holds true
    /// from before a sync pass cleared it through its own context.</summary>
    public void MarkSyncDirty(ISyncable entity)
    {
        entity.SyncDirty = true;
        Entry(entity).Property(nameof(ISyncable.SyncDirty)).IsModified = true;
    }

    /// <summary>Brings an edited object that this context no longer tracks (a page cleared the tracker) into the next
    /// save: a newer copy of its row that the context tracks takes its values; otherwise it is attached alone, without
    /// the objects it refers to, with every column modified.</summary>
    public void AttachEdited<T>(T entity) where T : class
    {
        var entry = Entry(entity);
        if (entry.State != EntityState.Detached) return;
        var key = entry.Metadata.FindPrimaryKey()!.Properties.Select(p => entry.Property(p.Name).CurrentValue);
        if (Set<T>().Local.FindEntryUntyped(key) is { } tracked) tracked.CurrentValues.SetValues(entity);
        else entry.State = EntityState.Modified;
    }

    /// <summary>Marks new/modified syncable entities (tasks, projects, folders, sticky notes, time entries, paused sessions, folder files) as changed,
    /// unless only their sync flags were modified in this save.</summary>
    private void MarkChangedSyncablesDirty()
    {
        // Only Added and Modified entries are flagged. Deleted entries are left alone here.
        foreach (var entry in ChangeTracker.Entries<ISyncable>())
        {
            if (entry.State == EntityState.Added)
            {
                entry.Entity.SyncDirty = true;
            }
            else if (entry.State == EntityState.Modified
                && entry.Properties.Any(property => property.IsModified && property.Metadata.Name is not ("SyncDirty" or "SyncEverSynced")))
            {
                MarkSyncDirty(entry.Entity);
            }
        }
    }

    /// <summary>True for a transient SQLite file/lock error. The exact exception Entity Framework surfaces can be wrapped
    /// (e.g. it may arrive as a plain DbUpdateException), so we walk the whole inner-exception chain rather than relying
    /// on the wrapping type.</summary>
    private static bool IsTemporarySqliteLock(Exception exception)
    {
        // Only the InnerException chain is followed. The inner list of an AggregateException is
        // not inspected.
        for (Exception? current = exception; current != null; current = current.InnerException)
        {
            if (current is SqliteException { SqliteErrorCode: 5 or 6 }) return true; // SQLITE_BUSY / SQLITE_LOCKED
        }
        return false;
    }

    protected override void OnModelCreating(ModelBuilder modelBuilder)
    {
        // Deleting a task deletes its subtasks as well.
        modelBuilder.Entity<TaskItem>()
            .HasMany(t => t.SubTasks)
            .WithOne(s => s.TaskItem)
            .HasForeignKey(s => s.TaskItemId)
            .OnDelete(DeleteBehavior.Cascade);

        // Optional project membership: deleting a project detaches its tasks instead of deleting them.
        modelBuilder.Entity<TaskItem>()
            .HasOne(t => t.Project)
            .WithMany(p => p.Tasks)
            .HasForeignKey(t => t.ProjectId)
            .OnDelete(DeleteBehavior.SetNull);

        // The change tracker nulls ProjectId and FolderId on loaded notes and tasks when the
        // parent is deleted. The database does so itself only where the column was created with a
        // foreign key.
        modelBuilder.Entity<StickyNote>()
            .HasOne(n => n.Project)
            .WithMany()
            .HasForeignKey(n => n.ProjectId)
            .OnDelete(DeleteBehavior.SetNull);

        modelBuilder.Entity<StickyNote>()
            .HasOne(n => n.Folder)
            .WithMany()
            .HasForeignKey(n => n.FolderId)
            .OnDelete(DeleteBehavior.SetNull);

        modelBuilder.Entity<TaskItem>()
            .HasOne(t => t.Folder)
            .WithMany()
            .HasForeignKey(t => t.FolderId)
            .OnDelete(DeleteBehavior.SetNull);

        // A second user with the same Email fails on save with a DbUpdateException.
        modelBuilder.Entity<User>().HasIndex(u => u.Email).IsUnique();

        // These members are computed in memory. Mapping them would make EF expect columns that the
        // schema patches never add.
        modelBuilder.Entity<TaskItem>().Ignore(t => t.CompletedSubTaskCount);
        modelBuilder.Entity<TaskItem>().Ignore(t => t.SubTaskCount);
        modelBuilder.Entity<TaskItem>().Ignore(t => t.HasSubTasks);
        modelBuilder.Entity<TaskItem>().Ignore(t => t.IsOverdue);
        modelBuilder.Entity<TaskItem>().Ignore(t => t.TagList);

        // These two are UI-only working fields on AiConversation: IsRenaming toggles the rename editor, DraftTitle
        // holds the in-progress rename text. They are never persisted.
        modelBuilder.Entity<AiConversation>().Ignore(c => c.IsRenaming);
        modelBuilder.Entity<AiConversation>().Ignore(c => c.DraftTitle);

        modelBuilder.Entity<TimeEntry>().Ignore(e => e.Duration);

        modelBuilder.Entity<Folder>().Ignore(f => f.DisplayPath);

        // AdoptStrayItemsIntoContainers inserts folders with raw SQL that names only the older
        // columns, so the sync columns take the defaults their schema patches give them.
        modelBuilder.Entity<Folder>().Property(f => f.SyncUid).IsRequired(false);
        modelBuilder.Entity<Folder>().Property(f => f.SyncDirty).HasDefaultValue(false);
        modelBuilder.Entity<Folder>().Property(f => f.SyncEverSynced).HasDefaultValue(false);
    }

    /// <summary>Applies idempotent schema patches for installs whose database predates a newer feature. A freshly
    /// created database already contains every column through EnsureCreated, so these checks then do nothing.</summary>
    public void ApplyManualSchemaPatches()
    {
        // Raw commands on EF's own connection. The patches run before any context query relies on
        // the new columns.
        var connection = Database.GetDbConnection();
        connection.Open();
        EnsureColumn(connection, "Users", "ServerAccessToken", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "ReminderSound", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Tasks", "RemoteId", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "OwnerName", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "LastEditedBy", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "LastEditedAt", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "RichContentXaml", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "ContentSummary", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "UseChatContentForSummary", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Projects", "RemoteId", "TEXT NULL");
        EnsureColumn(connection, "Projects", "OwnerName", "TEXT NULL");
        // Each table is created before its columns are patched. For a freshly created table, the
        // EnsureColumn calls that follow are no-ops because the CREATE statement already lists
        // those columns.
        EnsureStickyNotesTable(connection);
        EnsureColumn(connection, "StickyNotes", "Title", "TEXT NOT NULL DEFAULT ''");
        EnsureColumn(connection, "StickyNotes", "FolderName", "TEXT NULL");
        EnsureColumn(connection, "StickyNotes", "ProjectId", "INTEGER NULL");
        EnsureColumn(connection, "StickyNotes", "DueDate", "TEXT NULL");
        EnsureFoldersTable(connection);
        // EnsureColumn returns true only when it just added the column. The recolor therefore runs
        // once per database, at the upgrade that introduced ParentId.
        if (EnsureColumn(connection, "Folders", "ParentId", "INTEGER NULL"))
        {
            using var colorCommand = connection.CreateCommand();
            // Legacy default color was exactly '#64748B' (Slate); recolor only this exact value.
            // Later user choices are untouched.
            colorCommand.CommandText = "UPDATE Folders SET Color = '#FFC83D' WHERE Color = '#64748B'";
            colorCommand.ExecuteNonQuery();
        }
        EnsureColumn(connection, "StickyNotes", "FolderId", "INTEGER NULL");
        EnsureColumn(connection, "Tasks", "FolderId", "INTEGER NULL");
        // This must run after the FolderId column exists on StickyNotes, because both of its
        // statements read and write that column.
        MigrateLegacyNoteFolderNames(connection);
        EnsureAiConversationsTable(connection);
        EnsureAppointmentsTable(connection);
        EnsureColumn(connection, "Appointments", "ReminderMinutesBefore", "INTEGER NULL DEFAULT 15");
        EnsureColumn(connection, "Appointments", "ReminderSound", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Appointments", "ReminderFired", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Appointments", "SnoozedUntil", "TEXT NULL");
        EnsureTimeEntriesTable(connection);
        // Rows already present when the column is added receive the default. Users existing before
        // the upgrade are therefore treated as verified.
        EnsureColumn(connection, "Users", "IsEmailVerified", "INTEGER NOT NULL DEFAULT 1");
        EnsurePausedTimeSessionsTable(connection);
        EnsureFolderFilesTable(connection);
        // When a file was moved to the Trash—null while not deleted.
        EnsureColumn(connection, "FolderFiles", "DeletedAt", "TEXT NULL");
        EnsureColumn(connection, "FolderFiles", "IsFavorite", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "FolderFiles", "LinkedPath", "TEXT NULL");
        EnsureColumn(connection, "Folders", "IsFavorite", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Folders", "TagColor", "TEXT NULL");
        EnsureColumn(connection, "Folders", "LinkedPath", "TEXT NULL");
        // Optional tag color for a single file (null = default neutral color). Folders already have TagColor.
        EnsureColumn(connection, "FolderFiles", "TagColor", "TEXT NULL");
        EnsureColumn(connection, "Folders", "IsContainer", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Folders", "IconKind", "TEXT NULL");
        EnsureTrashEntriesTable(connection);
        // This depends on the IsContainer, IconKind, IsFavorite and ParentId columns and the
        // FolderFiles table. All of those are ensured above, so this call must stay after them.
        AdoptStrayItemsIntoContainers(connection);
        EnsureCategoriesTable(connection);
        EnsureColumn(connection, "Tasks", "SortOrder", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "StickyNotes", "SortOrder", "INTEGER NOT NULL DEFAULT 0");
        EnsureAlarmsTable(connection);
        EnsureColumn(connection, "Tasks", "LinkedFilePath", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "LinkUrl", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "LinkLabel", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "LinkColor", "TEXT NULL");
        // A note can now carry the same kind of link/file tag as a task—hyperlink to a file, URL or note label.
        EnsureColumn(connection, "StickyNotes", "LinkedFilePath", "TEXT NULL");
        EnsureColumn(connection, "StickyNotes", "LinkUrl", "TEXT NULL");
        EnsureColumn(connection, "StickyNotes", "LinkLabel", "TEXT NULL");
        EnsureColumn(connection, "StickyNotes", "LinkColor", "TEXT NULL");
        EnsureColumn(connection, "StickyNotes", "ContentRichXaml", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "SyncUid", "TEXT NULL");
        EnsureColumn(connection, "Tasks", "SyncDirty", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Tasks", "SyncEverSynced", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Projects", "SyncUid", "TEXT NULL");
        EnsureColumn(connection, "Projects", "SyncDirty", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Projects", "SyncEverSynced", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Folders", "SyncUid", "TEXT NULL");
        EnsureColumn(connection, "Folders", "SyncDirty", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "Folders", "SyncEverSynced", "INTEGER NOT NULL DEFAULT 0");
        EnsureSyncDeleteOutboxTable(connection);
        EnsureColumn(connection, "StickyNotes", "SyncUid", "TEXT NULL");
        EnsureColumn(connection, "StickyNotes", "SyncDirty", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "StickyNotes", "SyncEverSynced", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "TimeEntries", "SyncUid", "TEXT NULL");
        EnsureColumn(connection, "TimeEntries", "SyncDirty", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "TimeEntries", "SyncEverSynced", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "PausedTimeSessions", "SyncUid", "TEXT NULL");
        EnsureColumn(connection, "PausedTimeSessions", "SyncDirty", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "PausedTimeSessions", "SyncEverSynced", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "FolderFiles", "SyncUid", "TEXT NULL");
        EnsureColumn(connection, "FolderFiles", "SyncDirty", "INTEGER NOT NULL DEFAULT 0");
        EnsureColumn(connection, "FolderFiles", "SyncEverSynced", "INTEGER NOT NULL DEFAULT 0");
        // The actual file bytes are tracked separately from the metadata. Defaults to 1 so rows adopted into an
        // existing library still upload their bytes on the next sync.
        EnsureColumn(connection, "FolderFiles", "SyncContentDirty", "INTEGER NOT NULL DEFAULT 1");
        EnsureTaskContentEntriesTable(connection);
    }

    /// <summary>
    /// Creating this table before the StickyNotes, TimeEntries, PausedTimeSessions and FolderFiles
    /// sync columns has no dependency on them. Only the table's existence is ensured here.
    /// </summary>
    private static void EnsureSyncDeleteOutboxTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS SyncDeleteOutbox (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                UserId INTEGER NOT NULL,
                EntityType TEXT NOT NULL DEFAULT '',
                SyncUid TEXT NOT NULL DEFAULT '',
                CreatedAt TEXT NOT NULL DEFAULT ''
            )
            """;
        command.ExecuteNonQuery();
    }

    /// <summary>Categories were removed from the app; this only makes sure an empty Categories table exists.</summary>
    private static void EnsureCategoriesTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        // IF NOT EXISTS makes this a no-op on every run after the first, and it never drops or
        // alters an existing Categories table.
        command.CommandText = "CREATE TABLE IF NOT EXISTS Categories (Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT)";
        command.ExecuteNonQuery();
    }

    /// <summary>Folders became optional containers: a freshly seeded "ملفاتي" root is the fallback home for existing
    /// libraries that already have top-level user folders or items with no folder (those items sit at the root).
    /// Once a container exists, every folder that never got placed under one and every item with no folder move under
    /// that "ملفاتي" fallback—idempotent, so re-running after the editor seeded its own root changes nothing.</summary>
    private static void AdoptStrayItemsIntoContainers(System.Data.Common.DbConnection connection)
    {
        // Microsoft.Data.Sqlite runs every statement in the text in order, so the insert completes
        // before the two updates look for a container. Example: user 7 has top-level folders A and
        // B and no container. One container row is inserted for user 7, and A and B both get its
        // Id as ParentId.
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            INSERT INTO Folders (UserId, Name, Color, ParentId, CreatedAt, IsFavorite, IsContainer, IconKind)
            SELECT u.UserId, 'ملفاتي', '#FFC83D', NULL, strftime('%Y-%m-%d %H:%M:%f', 'now'), 0, 1, 'Harddisk'
            FROM (SELECT UserId FROM Folders WHERE IsContainer = 0 AND ParentId IS NULL
                  UNION SELECT UserId FROM FolderFiles WHERE FolderId IS NULL) u
            WHERE u.UserId NOT IN (SELECT UserId FROM Folders WHERE IsContainer = 1);

            UPDATE Folders SET ParentId = (SELECT MIN(c.Id) FROM Folders c WHERE c.UserId = Folders.UserId AND c.IsContainer = 1)
            WHERE IsContainer = 0 AND ParentId IS NULL;

            UPDATE FolderFiles SET FolderId = (SELECT MIN(c.Id) FROM Folders c WHERE c.UserId = FolderFiles.UserId AND c.IsContainer = 1)
            WHERE FolderId IS NULL;
            """;
        command.ExecuteNonQuery();
    }

    private static void EnsureTrashEntriesTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS TrashEntries (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                UserId INTEGER NOT NULL,
                Kind TEXT NOT NULL DEFAULT '',
                Title TEXT NOT NULL DEFAULT '',
                Payload TEXT NOT NULL DEFAULT '',
                DeletedAt TEXT NOT NULL DEFAULT ''
            )
            """;
        command.ExecuteNonQuery();
    }

    private static void EnsureFolderFilesTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS FolderFiles (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                UserId INTEGER NOT NULL,
                FolderId INTEGER NULL,
                Name TEXT NOT NULL DEFAULT '',
                StoredName TEXT NOT NULL DEFAULT '',
                Extension TEXT NOT NULL DEFAULT '',
                Size INTEGER NOT NULL DEFAULT 0,
                AddedAt TEXT NOT NULL DEFAULT ''
            )
            """;
        command.ExecuteNonQuery();
    }

    private static void EnsurePausedTimeSessionsTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS PausedTimeSessions (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                UserId INTEGER NOT NULL,
                TaskId INTEGER NOT NULL,
                AccumulatedSeconds REAL NOT NULL DEFAULT 0,
                PausedAt TEXT NOT NULL DEFAULT ''
            )
            """;
        command.ExecuteNonQuery();
    }

    private static void EnsureTimeEntriesTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS TimeEntries (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                UserId INTEGER NOT NULL,
                TaskId INTEGER NOT NULL,
                StartedAt TEXT NOT NULL DEFAULT '',
                EndedAt TEXT NULL
            )
            """;
        command.ExecuteNonQuery();
    }

    private static void EnsureAppointmentsTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS Appointments (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                UserId INTEGER NOT NULL,
                Title TEXT NOT NULL DEFAULT '',
                Location TEXT NULL,
                StartAt TEXT NOT NULL DEFAULT '',
                Notes TEXT NULL,
                Color TEXT NOT NULL DEFAULT '#8B5CF6',
                ReminderMinutesBefore INTEGER NULL DEFAULT 15,
                ReminderSound INTEGER NOT NULL DEFAULT 0,
                ReminderFired INTEGER NOT NULL DEFAULT 0,
                SnoozedUntil TEXT NULL,
                CreatedAt TEXT NOT NULL DEFAULT ''
            )
            """;
        command.ExecuteNonQuery();
    }

    private static void EnsureAlarmsTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS Alarms (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                UserId INTEGER NOT NULL,
                Title TEXT NOT NULL DEFAULT '',
                Time TEXT NOT NULL DEFAULT '',
                RepeatDaily INTEGER NOT NULL DEFAULT 0,
                IsEnabled INTEGER NOT NULL DEFAULT 1,
                Sound INTEGER NOT NULL DEFAULT 0,
                Fired INTEGER NOT NULL DEFAULT 0,
                CreatedAt TEXT NOT NULL DEFAULT ''
            )
            """;
        command.ExecuteNonQuery();
    }

    private static void EnsureAiConversationsTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS AiConversations (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                UserId INTEGER NOT NULL,
                Title TEXT NOT NULL DEFAULT 'محادثة جديدة',
                MessagesJson TEXT NOT NULL DEFAULT '[]',
                HistoryJson TEXT NOT NULL DEFAULT '[]',
                CreatedAt TEXT NOT NULL DEFAULT '',
                UpdatedAt TEXT NOT NULL DEFAULT ''
            )
            """;
        command.ExecuteNonQuery();
    }

    /// <summary>Older builds stored a free-text notes folder on each note. This adopts any distinct names into real
    /// folders and links those notes up, so an upgraded database keeps its existing groupings.</summary>
    private static void MigrateLegacyNoteFolderNames(System.Data.Common.DbConnection connection)
    {
        // Folders are created first so the link step below finds a folder for every remaining
        // name.
        using (var create = connection.CreateCommand())
        {
            create.CommandText =
                """
                INSERT INTO Folders (UserId, Name, Color, CreatedAt)
                SELECT DISTINCT UserId, TRIM(FolderName), '#64748B', datetime('now')
                FROM StickyNotes
                WHERE FolderId IS NULL AND FolderName IS NOT NULL AND TRIM(FolderName) != ''
                AND NOT EXISTS (
                    SELECT 1 FROM Folders f
                    WHERE f.UserId = StickyNotes.UserId AND LOWER(f.Name) = LOWER(TRIM(StickyNotes.FolderName))
                )
                """;
            create.ExecuteNonQuery();
        }

        using var link = connection.CreateCommand();
        // Only notes without a FolderId and with a non-blank FolderName are touched, so re-running
        // leaves already linked notes unchanged. FolderName itself is kept.
        link.CommandText =
            """
            UPDATE StickyNotes
            SET FolderId = (
                SELECT f.Id FROM Folders f
                WHERE f.UserId = StickyNotes.UserId AND LOWER(f.Name) = LOWER(TRIM(StickyNotes.FolderName))
            )
            WHERE FolderId IS NULL AND FolderName IS NOT NULL AND TRIM(FolderName) != ''
            """;
        link.ExecuteNonQuery();
    }

    private static void EnsureFoldersTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS Folders (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                UserId INTEGER NOT NULL,
                Name TEXT NOT NULL DEFAULT '',
                Color TEXT NOT NULL DEFAULT '#FFC83D',
                CreatedAt TEXT NOT NULL DEFAULT ''
            )
            """;
        command.ExecuteNonQuery();
    }

    private static void EnsureStickyNotesTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS StickyNotes (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                UserId INTEGER NOT NULL,
                Title TEXT NOT NULL DEFAULT '',
                Content TEXT NOT NULL DEFAULT '',
                Color TEXT NOT NULL DEFAULT '#FDE68A',
                Left REAL NOT NULL DEFAULT 120,
                Top REAL NOT NULL DEFAULT 120,
                Width REAL NOT NULL DEFAULT 260,
                Height REAL NOT NULL DEFAULT 260,
                IsOpen INTEGER NOT NULL DEFAULT 0,
                CreatedAt TEXT NOT NULL DEFAULT '',
                UpdatedAt TEXT NOT NULL DEFAULT ''
            )
            """;
        command.ExecuteNonQuery();
    }

    private static void EnsureTaskContentEntriesTable(System.Data.Common.DbConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText =
            """
            CREATE TABLE IF NOT EXISTS TaskContentEntries (
                Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
                TaskId INTEGER NOT NULL,
                RemoteId TEXT NOT NULL DEFAULT '',
                AuthorName TEXT NOT NULL DEFAULT '',
                ContentXaml TEXT NOT NULL DEFAULT '',
                CreatedAt TEXT NOT NULL DEFAULT ''
            )
            """;
        command.ExecuteNonQuery();
    }

    /// <summary>
    /// table, column and definition are pasted into SQL text, so only fixed names from this class
    /// may be passed. Returns true only when the column was missing and has now been added.
    /// </summary>
    private static bool EnsureColumn(System.Data.Common.DbConnection connection, string table, string column, string definition)
    {
        using var check = connection.CreateCommand();
        check.CommandText = $"PRAGMA table_info({table})";
        using var reader = check.ExecuteReader();
        var exists = false;
        while (reader.Read())
        {
            if (string.Equals(reader.GetString(1), column, StringComparison.OrdinalIgnoreCase))
            {
                exists = true;
                break;
            }
        }
        reader.Close();
        if (!exists)
        {
            using var alter = connection.CreateCommand();
            // SQLite refuses ADD COLUMN with NOT NULL unless a non-null default is given. This is
            // why every NOT NULL definition passed in carries a DEFAULT, which also fills existing
            // rows.
            alter.CommandText = $"ALTER TABLE {table} ADD COLUMN {column} {definition}";
            alter.ExecuteNonQuery();
        }
        return !exists;
    }
}
