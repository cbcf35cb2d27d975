using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using TaskManager.Models;

namespace TaskManager.ViewModels;

public partial class SubTaskEditItem : ObservableObject
{
    public int Id { get; }

    [ObservableProperty]
    private string _title;

    [ObservableProperty]
    private bool _isCompleted;

    public SubTaskEditItem(int id, string title, bool isCompleted)
    {
        Id = id;
        // Assigns the backing fields directly, so construction raises no property-change
        // notifications.
        _title = title;
        _isCompleted = isCompleted;
    }
}

public class TaskCalendarDayCell
{
    public DateTime Date { get; init; }

    public bool IsCurrentMonth { get; init; }

    public bool IsToday { get; init; }

    public int TaskCount { get; init; }

    public int Day => Date.Day;
}

public class TaskTimelineGroup
{
    public DateTime? Date { get; init; }

    public string DateLabel { get; init; } = string.Empty;

    public List<TaskItem> Items { get; init; } = new();

    public bool IsToday { get; init; }

    public bool IsPast { get; init; }
}

public class KanbanColumnView
{
    public TaskState Status { get; init; }

    /// <summary>
    /// Unlike the other members this is settable, but the class raises no change notifications, so
    /// later edits won't refresh existing bindings.
    /// </summary>
    public string Title { get; set; } = string.Empty;

    public string ColorHex { get; init; } = "#94A3B8";

    public ObservableCollection<TaskItem> Tasks { get; init; } = new();
}
