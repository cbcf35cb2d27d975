/*
 * Keeps at most one window per sticky note id, and focuses an existing window instead of opening a
 * duplicate. An entry leaves the map when its window closes or reports its note deleted, and that
 * deletion is raised again through NoteDeleted. Opening a note marks it open and saves that change
 * without awaiting it.
 */
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;

namespace TaskManager.Services;

public class StickyNoteWindowManager
{
    private readonly Dictionary<int, StickyNoteWindow> _openWindows = new();
    private readonly IServiceProvider _serviceProvider;

    public StickyNoteWindowManager(IServiceProvider serviceProvider) => _serviceProvider = serviceProvider;

    public int OpenWindowCount => _openWindows.Count;

    public void OpenOrFocus(StickyNote note)
    {
        if (_openWindows.TryGetValue(note.Id, out var existing))
        {
            // Show followed by setting Normal brings back a hidden or minimized window before it
            // is activated.
            existing.Show();
            existing.WindowState = System.Windows.WindowState.Normal;
            existing.Activate();
            return;
        }

        var win = new StickyNoteWindow(note, _serviceProvider);
        win.Closed += (_, _) => _openWindows.Remove(note.Id);
        win.NoteDeleted += n => { _openWindows.Remove(n.Id); NoteDeleted?.Invoke(n); };
        _openWindows[note.Id] = win;
        note.IsOpen = true;
        // The save runs in its own DI scope, so it uses a separate StickyNoteService and database
        // context.
        _ = PersistAsync(note);
        win.Show();
    }

    private async Task PersistAsync(StickyNote note)
    {
        using var scope = _serviceProvider.CreateScope();
        var svc = scope.ServiceProvider.GetRequiredService<StickyNoteService>();
        await svc.UpdateAsync(note);
    }

    public void RefreshOpenNote(StickyNote updated)
    {
        if (_openWindows.TryGetValue(updated.Id, out var win))
            win.ApplyRemoteUpdate(updated);
    }

    public void CloseWindow(int noteId)
    {
        if (_openWindows.TryGetValue(noteId, out var win))
            win.Close();
    }

    public void CloseAll()
    {
        // The list snapshot is needed because each Closed handler removes its entry from the
        // dictionary during the loop.
        foreach (var win in _openWindows.Values.ToList())
            win.Close();
    }

    public event Action<StickyNote>? NoteDeleted;
}
