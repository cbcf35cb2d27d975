/*
 * Fetches Explorer-style thumbnails for files and returns them as frozen WPF bitmaps. GetAsync
 * answers from a cache keyed by path and clamped size. On a miss it queues a request for one
 * lazily started worker thread, which loads the image through the shell, caches the result (null
 * included) and completes the caller's task. Invalidate drops every cached size for a path so the
 * next request loads it again.
 */
using System.Collections.Concurrent;
using System.Runtime.InteropServices;
using System.IO;
using System.Windows.Interop;
using System.Windows.Media.Imaging;

namespace TaskManager.Services;

/// <summary>
/// Real Windows thumbnails — the same preview Explorer shows for the file, via
/// IShellItemImageFactory. Loads happen on one background STA thread and are
/// cached.
/// </summary>
public static class ShellThumbnails
{
    [DllImport("shell32.dll", CharSet = CharSet.Unicode)]
    private static extern int SHCreateItemFromParsingName(
        string path, nint pbc, ref Guid riid,
        [MarshalAs(UnmanagedType.Interface)] out IShellItemImageFactory factory);

    [DllImport("gdi32.dll")]
    private static extern bool DeleteObject(nint hObject);

    [ComImport, Guid("bcc18b79-ba16-442f-80c4-8a59c30c463b"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    private interface IShellItemImageFactory
    {
        [PreserveSig]
        int GetImage(Size32 size, SIIGBF flags, out nint phbm);
    }

    [StructLayout(LayoutKind.Sequential)]
    private struct Size32 { public int Width, Height; }

    [Flags]
    private enum SIIGBF { ResizeToFit = 0x00, BiggerSizeOk = 0x01 }

    /// <summary>
    /// Requests wait here until the worker takes them, one at a time, in arrival order.
    /// </summary>
    private static readonly BlockingCollection<Request> Queue = new();
    /// <summary>
    /// Failed loads are stored as null too, so a missing file keeps answering null until Invalidate
    /// removes its entries.
    /// </summary>
    private static readonly System.Collections.Concurrent.ConcurrentDictionary<
        (string Path, int Size), BitmapSource> Cache = new();
    private static readonly object StartLock = new();
    private static Thread? _worker;

    /// <summary>Thumbnail for a file, or null if none is available.</summary>
    public static Task<BitmapSource?> GetAsync(string path, int size)
    {
        // Sizes outside 16–256 are pulled into range before the lookup, so a request for 300 and
        // one for 256 share a single cache entry.
        size = Math.Clamp(size, 16, 256);
        if (Cache.TryGetValue((path, size), out var hit))
            return Task.FromResult<BitmapSource?>(hit);

        EnsureWorker();
        var req = new Request(path, size,
            new TaskCompletionSource<BitmapSource?>(TaskCreationOptions.RunContinuationsAsynchronously));
        Queue.Add(req);
        return req.Completion.Task;
    }

    /// <summary>Forget a cached thumbnail (after a known path change).</summary>
    public static void Invalidate(string path)
    {
        // Matches the path case-insensitively across all sizes, and copies the matching keys to a
        // list before removing them from the dictionary.
        foreach (var key in Cache.Keys.Where(k => string.Equals(k.Path, path,
                     StringComparison.OrdinalIgnoreCase)).ToList())
            Cache.TryRemove(key, out _);
    }

    private static void EnsureWorker()
    {
        // The lock means concurrent first calls start only one worker.
        lock (StartLock)
        {
            if (_worker is not null) return;
            _worker = new Thread(Work) { IsBackground = true, Name = "ShellThumbnails" };
            _worker.SetApartmentState(ApartmentState.STA);
            _worker.Start();
        }
    }

    private static void Work()
    {
        // Blocks until a request arrives; no polling.
        foreach (var req in Queue.GetConsumingEnumerable())
        {
            BitmapSource? image = null;
            try
            {
                // A missing file, or any exception thrown by Load, leaves the image null.
                if (File.Exists(req.Path))
                    image = Load(req.Path, req.Size);
            }
            catch { }
            Cache[(req.Path, req.Size)] = image;
            req.Completion.TrySetResult(image);
        }
    }

    private static BitmapSource? Load(string path, int size)
    {
        var guid = typeof(IShellItemImageFactory).GUID;
        // A nonzero HRESULT or a null factory means the shell cannot provide a thumbnail for this
        // path.
        if (SHCreateItemFromParsingName(path, nint.Zero, ref guid, out var factory) != 0 || factory is null)
            return null;
        try
        {
            var rc = factory.GetImage(new Size32 { Width = size, Height = size },
                SIIGBF.ResizeToFit, out var hbmp);
            if (rc != 0 || hbmp == nint.Zero) return null;
            // The finally block deletes the GDI bitmap whether or not the conversion succeeds.
            try
            {
                var bmp = Imaging.CreateBitmapSourceFromHBitmap(hbmp, nint.Zero,
                    System.Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
                // Freezing is needed because the bitmap is created on the worker thread but used
                // on the UI thread.
                bmp.Freeze();
                return bmp;
            }
            finally { DeleteObject(hbmp); }
        }
        finally { Marshal.ReleaseComObject(factory); }
    }

    private record Request(string Path, int Size,
        TaskCompletionSource<BitmapSource?> Completion);
}
