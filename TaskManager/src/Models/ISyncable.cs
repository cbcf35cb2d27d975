namespace TaskManager.Models;

/// <summary>
/// A row that DataSyncEngine pushes to and pulls from the server, matched by SyncUid.
/// </summary>
public interface ISyncable
{
    string SyncUid { get; set; }
    bool SyncDirty { get; set; }
}
