using System.Media;
using System.Windows.Threading;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// Maps a <see cref="ReminderSoundType"/> to one of the OS-bundled sounds
/// (<see cref="SystemSounds"/> — no audio assets ship with the app) and
/// plays it. <see cref="StartLooping"/> is our own timer on top of it, since
/// SystemSounds only plays a single one-shot.
/// </summary>
public class AlarmSoundPlayer
{
    private DispatcherTimer? _timer;

    /// <summary>
    /// Any sound type without its own arm falls back to Beep.
    /// </summary>
    public static SystemSound Resolve(ReminderSoundType type) => type switch
    {
        ReminderSoundType.Bell => SystemSounds.Asterisk,
        ReminderSoundType.Chime => SystemSounds.Question,
        ReminderSoundType.Alert => SystemSounds.Exclamation,
        ReminderSoundType.Digital => SystemSounds.Hand,
        _ => SystemSounds.Beep,
    };

    /// <summary>Plays the chosen sound now and re-plays it every 1.4 seconds
    /// until <see cref="Stop"/>.</summary>
    public void StartLooping(ReminderSoundType type)
    {
        // Stops any earlier loop first, or its timer would keep playing with no reference left to
        // stop it.
        Stop();
        var sound = Resolve(type);
        sound.Play();
        // Ticks on the dispatcher of the calling thread. The first play is immediate above, and
        // repeats follow every 1.4 seconds.
        _timer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(1400) };
        _timer.Tick += (_, _) => sound.Play();
        _timer.Start();
    }

    public void Stop()
    {
        _timer?.Stop();
        _timer = null;
    }
}
