/*
 * Registers Ctrl+Shift+T as a system-wide hotkey on a WPF window and raises QuickAddRequested when
 * Windows delivers it. Register needs a window that already has a handle, because it hooks that
 * window's message loop and registers the hotkey against the same handle. Dispose unregisters the
 * hotkey and removes the hook.
 */
using System.Runtime.InteropServices;
using System.Windows.Interop;

namespace TaskManager.Services;

public class GlobalHotkeyService : IDisposable
{
    private const int WM_HOTKEY = 0x0312;
    private const int HotkeyId = 9000;
    // MOD_CONTROL | MOD_SHIFT (Ctrl+Shift+T)
    private const uint ModControl = 0x0002;
    private const uint ModShift = 0x0004;
    private const uint VkT = 0x54;

    private HwndSource? _source;
    private IntPtr _windowHandle;

    public event Action? QuickAddRequested;

    public void Register(System.Windows.Window window)
    {
        _windowHandle = new WindowInteropHelper(window).Handle;
        _source = HwndSource.FromHwnd(_windowHandle);
        _source?.AddHook(HwndHook);
        RegisterHotKey(_windowHandle, HotkeyId, ModControl | ModShift, VkT);
    }

    private IntPtr HwndHook(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
    {
        // The id is checked as well, so WM_HOTKEY messages for other hotkeys registered on the
        // same window do not raise the event.
        if (msg == WM_HOTKEY && wParam.ToInt32() == HotkeyId)
        {
            QuickAddRequested?.Invoke();
            handled = true;
        }

        return IntPtr.Zero;
    }

    [DllImport("user32.dll")]
    private static extern bool RegisterHotKey(IntPtr hWnd, int id, uint fsModifiers, uint vk);

    [DllImport("user32.dll")]
    private static extern bool UnregisterHotKey(IntPtr hWnd, int id);

    public void Dispose()
    {
        if (_windowHandle != IntPtr.Zero)
        {
            UnregisterHotKey(_windowHandle, HotkeyId);
        }

        _source?.RemoveHook(HwndHook);
    }
}
