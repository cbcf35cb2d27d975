/*
 * Polls every 15 seconds how long the whole system has gone without input. It invokes the callback
 * once the configured idle time is reached, then stays stopped until Configure is called again.
 */
using System.Runtime.InteropServices;
using System.Windows.Threading;

namespace TaskManager.Services;

public class IdleMonitorService : IDisposable
{
    [StructLayout(LayoutKind.Sequential)]
    private struct LastInputInfo
    {
        public uint cbSize;
        public uint dwTime;
    }

    [DllImport("user32.dll")]
    private static extern bool GetLastInputInfo(ref LastInputInfo plii);

    private readonly DispatcherTimer _timer;
    private bool _enabled;
    private int _idleMinutes;
    private Action? _onTimeout;

    public IdleMonitorService()
    {
        _timer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(15) };
        _timer.Tick += (_, _) => CheckIdle();
    }

    public void Configure(bool enabled, int idleMinutes, Action onTimeout)
    {
        _enabled = enabled;
        _idleMinutes = idleMinutes;
        _onTimeout = onTimeout;
        if (enabled)
        {
            _timer.Start();
        }
        else
        {
            _timer.Stop();
        }
    }

    public void Stop() => _timer.Stop();

    private void CheckIdle()
    {
        if (!_enabled)
        {
            return;
        }

        // With idleMinutes 5 the threshold is 300000 ms, and with 0 it fires on the first tick.
        // Stopping the timer first prevents repeated callbacks while the user stays idle.
        if (GetIdleMilliseconds() >= _idleMinutes * 60_000L)
        {
            _timer.Stop();
            _onTimeout?.Invoke();
        }
    }

    private static long GetIdleMilliseconds()
    {
        var info = new LastInputInfo { cbSize = (uint)Marshal.SizeOf(typeof(LastInputInfo)) };
        if (!GetLastInputInfo(ref info))
        {
            // A failed call counts as no idle time, so it never triggers a timeout.
            return 0;
        }

        // Unsigned subtraction stays correct when the tick counter wraps around.
        return (uint)Environment.TickCount - info.dwTime;
    }

    public void Dispose() => _timer.Stop();
}
