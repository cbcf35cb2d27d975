using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// Owns every open <see cref="TaskWidgetWindow"/> so any number of configured
/// widgets can live side by side, plus the settings that describe them.
/// </summary>
public class TaskWidgetWindowManager
{
    private readonly IServiceProvider _serviceProvider;
    private readonly TaskWidgetSettingsService _settingsService;
    /// <summary>
    /// Keyed by WidgetConfig.Id, with at most one window per configuration.
    /// </summary>
    private readonly Dictionary<string, TaskWidgetWindow> _windows = new();

    public TaskWidgetWindowManager(IServiceProvider serviceProvider, TaskWidgetSettingsService settingsService)
    {
        _serviceProvider = serviceProvider;
        _settingsService = settingsService;
    }

    public bool IsOpen => _windows.Count > 0;
    public int OpenCount => _windows.Count;

    /// <summary>Raised when a widget is closed from its own close button.</summary>
    public event Action<string>? WidgetRemovedByUser;

    /// <summary>Raised when a widget finished writing a change to the shared data store.</summary>
    public event Action? DataChangedByWidget;

    /// <summary>
    /// Lets a widget announce a committed data change so every open consumer
    /// (the tasks screen, the other widgets) reloads.
    /// </summary>
    public void NotifyDataChanged() => DataChangedByWidget?.Invoke();

    public void Show(WidgetConfig config)
    {
        // Showing a configuration that is already open just brings its window forward.
        if (_windows.TryGetValue(config.Id, out var existing))
        {
            existing.Activate();
            return;
        }

        var window = new TaskWidgetWindow(_serviceProvider, this, config);
        // The close button deletes the configuration permanently. Close and CloseAll keep it, so
        // RestoreAll reopens those widgets.
        window.CloseRequested += () =>
        {
            _settingsService.RemoveWidget(config.Id);
            WidgetRemovedByUser?.Invoke(config.Id);
            window.Close();
        };
        // Removal happens on Closed so every close path keeps the dictionary accurate.
        window.Closed += (_, _) => _windows.Remove(config.Id);

        _windows[config.Id] = window;
        window.Show();
    }

    public WidgetConfig AddNew(string? name = null)
    {
        var config = _settingsService.AddWidget(name);
        Show(config);
        return config;
    }

    public void Rename(string id, string name)
    {
        _settingsService.RenameWidget(id, name);
        if (_windows.TryGetValue(id, out var window))
            window.SetDisplayName(name);
    }

    public void Close(string id) => _windows.GetValueOrDefault(id)?.Close();

    public void CloseAll()
    {
        // ToList takes a snapshot because each Closed handler removes its entry while the loop
        // runs.
        foreach (var window in _windows.Values.ToList())
            window.Close();
    }

    public void RestoreAll()
    {
        foreach (var config in _settingsService.Load().Widgets)
            Show(config);
    }
}
