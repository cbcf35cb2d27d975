using TaskManager.Models;
using TaskManager.Services;
using TaskManager.ViewModels;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>The settings page's own saving rules, through SettingsViewModel (none of its constructor's work touches WPF).</summary>
public class SettingsPageTests
{
    [Fact]
    public void ASharingEditKeepsTheRoomCodesWrittenSinceThePageOpened()
    {
        using var h = new AppHarness();
        var store = h.Get<SharedNotesConfigService>();
        store.Save(new SharedNotesConfig { DataSyncEnabled = true, RoomCode = "OLD12345", OwnRoomCode = "OWN1" });
        var page = new SettingsViewModel(h.Session, h.Get<AuthService>(), h.Get<StartupRegistryService>(), h.Get<StartupSettingsService>(),
            h.Get<SecuritySettingsService>(), store, h.Get<AiChatSettingsService>(), null!, h.Get<TaskWidgetSettingsService>(), null!);

        // What RoomMembershipService writes after the owner removed this user.
        var removed = store.Load();
        removed.RoomCode = removed.OwnRoomCode = "NEW98765";
        store.Save(removed);
        page.SharingMode = TaskSharingMode.EditableByAll;

        var saved = store.Load();
        Assert.Equal(("NEW98765", "NEW98765", TaskSharingMode.EditableByAll), (saved.RoomCode, saved.OwnRoomCode, saved.SharingMode));
    }
}
