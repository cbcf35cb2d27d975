/*
 * Holds a file kept in a folder: its display name and stored name, extension, size, favourite
 * flag, tag colour and optional linked path, plus the ISyncable bookkeeping fields.
 */
namespace TaskManager.Models;

public class FolderFile : ISyncable
{
    public int Id { get; set; }
    public int UserId { get; set; }
    public bool SyncEverSynced { get; set; }
    public int? FolderId { get; set; }
    public long Size { get; set; }
    public DateTime? DeletedAt { get; set; }
    public bool IsFavorite { get; set; }
    public string? TagColor { get; set; }
    public string? LinkedPath { get; set; }
    public string SyncUid { get; set; } = Guid.NewGuid().ToString();
    /// <summary>
    /// A new instance starts with both the record and its content flagged dirty, under a fresh GUID
    /// SyncUid.
    /// </summary>
    public bool SyncDirty { get; set; } = true;
    public bool SyncContentDirty { get; set; } = true;
    public string Name { get; set; } = string.Empty;
    public string StoredName { get; set; } = string.Empty;
    public string Extension { get; set; } = string.Empty;
    public DateTime AddedAt { get; set; } = DateTime.Now;
}
