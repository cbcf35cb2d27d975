using System.Windows;
using System.Windows.Input;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;
using TaskManager.Services;

namespace TaskManager;

/// <summary>
/// A small floating window that lists the signed-in user's open tasks; ticking one completes it.
/// </summary>
public partial class TaskWidgetWindow : Window
{
    private readonly IServiceProvider _serviceProvider;
    private readonly TaskWidgetWindowManager _manager;
    private readonly WidgetConfig _config;
    private readonly TaskWidgetSettingsService _settingsService;

    /// <summary>Raised by the widget's own close button; the manager then removes the widget.</summary>
    public event Action? CloseRequested;

    public TaskWidgetWindow(IServiceProvider serviceProvider, TaskWidgetWindowManager manager, WidgetConfig config)
    {
        InitializeComponent();
        _serviceProvider = serviceProvider;
        _manager = manager;
        _config = config;
        _settingsService = serviceProvider.GetRequiredService<TaskWidgetSettingsService>();

        Left = config.Left;
        Top = config.Top;
        SetDisplayName(config.Name);

        // Every widget reloads when any of them (this one included) completes a task.
        _manager.DataChangedByWidget += OnDataChanged;
        Closing += (_, _) => SavePosition();
        Closed += (_, _) => _manager.DataChangedByWidget -= OnDataChanged;

        _ = LoadTasksAsync();
    }

    public void SetDisplayName(string name)
    {
        NameText.Text = name;
        Title = name;
    }

    private void OnDataChanged() => _ = LoadTasksAsync();

    private async Task LoadTasksAsync()
    {
        List<TaskItem> open;
        try
        {
            using var scope = _serviceProvider.CreateScope();
            var tasks = await scope.ServiceProvider.GetRequiredService<TaskService>().GetAllAsync();
            open = tasks.Where(t => !t.IsCompleted).ToList();
        }
        catch (InvalidOperationException)
        {
            // Nobody is signed in yet.
            open = new List<TaskItem>();
        }

        TasksList.ItemsSource = open;
        EmptyText.Visibility = open.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
    }

    private async void TaskCheckBox_Checked(object sender, RoutedEventArgs e)
    {
        if (sender is not FrameworkElement { DataContext: TaskItem task }) return;
        try
        {
            using var scope = _serviceProvider.CreateScope();
            await scope.ServiceProvider.GetRequiredService<TaskService>().SetCompletedAsync(task.Id, true);
        }
        catch (Exception)
        {
            // Not saved: the reload below shows the task unticked again.
        }
        // The reload that follows drops the completed task from this list too.
        _manager.NotifyDataChanged();
    }

    private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
    {
        // DragMove returns once the button is released, so the new position is saved then.
        if (e.ButtonState != MouseButtonState.Pressed) return;
        DragMove();
        SavePosition();
    }

    private void CloseButton_Click(object sender, RoutedEventArgs e) => CloseRequested?.Invoke();

    private void SavePosition() => _settingsService.UpdatePosition(_config.Id, Left, Top);
}
