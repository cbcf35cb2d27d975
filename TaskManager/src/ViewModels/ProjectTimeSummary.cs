/*
 * Holds a project's name, a hex color string with a fixed default, and display text.
 */
namespace TaskManager.ViewModels;

public class ProjectTimeSummary
{
    public string ProjectName { get; set; } = string.Empty;
    public string Color { get; set; } = "#3B82F6";
    public string Display { get; set; } = string.Empty;
}
