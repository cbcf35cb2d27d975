/*
 * Holds one appointment's data. The [ObservableProperty] attributes on the private fields let the
 * CommunityToolkit generator create public properties that raise change notifications. Id, UserId
 * and CreatedAt are plain auto-properties that raise none.
 */
using System.Diagnostics.CodeAnalysis;
using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models;

/// <summary>
/// A calendar appointment ("موعد") with an optional local reminder.
/// </summary>
public partial class Appointment : ObservableObject
{
    public int Id { get; set; }
    public int UserId { get; set; }
    /// <summary>
    /// Stamped with local time, not UTC, when the object is constructed, unless a caller later
    /// assigns it.
    /// </summary>
    public DateTime CreatedAt { get; set; } = DateTime.Now;

    [ObservableProperty]
    private string _title = string.Empty;

    [ObservableProperty]
    private string? _location;

    [ObservableProperty]
    private DateTime _startAt = DateTime.Now;

    [ObservableProperty]
    private string? _notes;

    [ObservableProperty]
    private string _color = "#8B5CF6";

    [ObservableProperty]
    private int? _reminderMinutesBefore = 15; // null = no local reminder

    [ObservableProperty]
    private ReminderSoundType _reminderSound = ReminderSoundType.Default;

    [ObservableProperty]
    private bool _reminderFired = false;

    [ObservableProperty]
    private DateTime? _snoozedUntil = null;
}
