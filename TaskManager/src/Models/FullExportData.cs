/*
 * Bundle of projects, folders, tasks, notes and appointments used for a full export. Each list
 * starts empty rather than null.
 */
namespace TaskManager.Models;

public class FullExportData
{
    public List<Project> Projects { get; set; } = new();
    public List<Folder> Folders { get; set; } = new();
    public List<TaskItem> Tasks { get; set; } = new();
    public List<StickyNote> Notes { get; set; } = new();
    public List<Appointment> Appointments { get; set; } = new();
}
