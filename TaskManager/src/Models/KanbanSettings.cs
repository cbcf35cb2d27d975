/*
 * Stored Kanban board layout: one entry per column, holding its task state, display order and
 * title.
 */
namespace TaskManager.Models;

public class KanbanColumnSettings
{
    public TaskState Status { get; set; }
    public int Order { get; set; }
    public string Title { get; set; } = string.Empty;
}

public class KanbanSettings
{
    public List<KanbanColumnSettings> Columns { get; set; } = new();
}
