using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// What a deleted folder held, kept beside it in the trash so that a restore puts it all back:
/// its sub-folders, tasks and notes, and the folder each trashed file was in (file id → folder id).
/// An entry of the ids-only form lists rows that still exist, which a restore links back to the folder.
/// </summary>
public class FolderMembers
{
    public List<Folder> SubFolders { get; set; } = new();
    public List<TaskItem> TaskItems { get; set; } = new();
    public List<StickyNote> NoteItems { get; set; } = new();
    public Dictionary<int, int> FileFolders { get; set; } = new();
    public List<int> Folders { get; set; } = new();
    public List<int> Files { get; set; } = new();
    public List<int> Tasks { get; set; } = new();
    public List<int> Notes { get; set; } = new();
}
