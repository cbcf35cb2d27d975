using System.Collections.ObjectModel;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Services;

namespace TaskManager.ViewModels;

/// <summary>The reports page: the time tracked on each project's tasks, one row a project.</summary>
public class ReportsViewModel
{
    private readonly IServiceProvider _services;

    public ObservableCollection<ProjectTimeSummary> ProjectTimes { get; } = new();

    public ReportsViewModel(IServiceProvider services) => _services = services;

    /// <summary>Sums the closed time entries; a running one counts once it stops.</summary>
    public async Task LoadAsync()
    {
        using var scope = _services.CreateScope();
        var tracking = scope.ServiceProvider.GetRequiredService<TimeTrackingService>();
        var rows = new List<ProjectTimeSummary>();
        foreach (var project in await scope.ServiceProvider.GetRequiredService<ProjectService>().GetAllAsync())
        {
            var total = TimeSpan.Zero;
            foreach (var task in project.Tasks)
                foreach (var entry in await tracking.GetForTaskAsync(task.Id))
                    total += entry.Duration ?? TimeSpan.Zero;
            rows.Add(new ProjectTimeSummary { ProjectName = project.Name, Color = project.Color, Display = TimeTrackingService.FormatDuration(total) });
        }
        ProjectTimes.Clear();
        foreach (var row in rows) ProjectTimes.Add(row);
    }
}
