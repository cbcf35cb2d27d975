/*
 * Holds one alarm's title, time, daily repeat, enabled flag, sound and fired flag as observable
 * properties for bound views. Id, UserId and CreatedAt are plain properties that raise no change
 * notifications.
 */
using System;
using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models
{
    /// <summary>
    /// A scheduled alarm, optionally repeating daily, with its own sound.
    /// </summary>
    public partial class Alarm : ObservableObject
    {
        [ObservableProperty] private string _title = string.Empty;
        [ObservableProperty] private DateTime _time = DateTime.Now;
        [ObservableProperty] private bool _repeatDaily;
        [ObservableProperty] private bool _isEnabled = true;
        [ObservableProperty] private ReminderSoundType _sound;
        [ObservableProperty] private bool _fired;

        public int Id { get; set; }
        public int UserId { get; set; }
        public DateTime CreatedAt { get; set; } = DateTime.Now;
    }
}
