/*
 * Account tests that run on the device alone, through AppHarness. AppHarness supplies a signed-in
 * user (h.User), its services and a session. The tests cover signing out and signing in as someone
 * else, deleting an account while another user's rows stay, and resetting a password locally when
 * the email has no server account.
 */
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Data;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>The account jobs of the profile page and the sign-in window, on this device (no server).</summary>
public class AccountTests
{
    private const string Password = "secret-123";

    [Fact]
    public async Task AfterASignOutTheNextUserSeesOnlyTheirOwnData()
    {
        using var h = new AppHarness();
        await h.Get<TaskService>().AddAsync(new TaskItem { Title = "مهمة سارة" });
        var saved = h.Get<SavedLoginService>();
        // Remembered without a password: its encryption is Windows' own.
        saved.Save(new SavedLoginData { Email = h.User.Email, AutoLoginUserId = h.User.Id });

        h.Session.SignOut();
        // Clearing the auto-login id keeps the next start from signing the old user back in, while
        // the remembered email stays.
        saved.ClearAutoLogin();
        Assert.Null(saved.Load().AutoLoginUserId);

        // The next start signs in through the window, on fresh services.
        using var scope = h.Services.CreateScope();
        // Services from a new scope stand for the next app start. They act for whoever the session
        // signs in next.
        var auth = scope.ServiceProvider.GetRequiredService<AuthService>();
        Assert.True((await auth.RegisterAsync("عمر", "omar@example.com", Password, null)).Success);
        h.Session.SignIn((await auth.LoginAsync("omar@example.com", Password)).User!);
        await scope.ServiceProvider.GetRequiredService<TaskService>().AddAsync(new TaskItem { Title = "مهمة عمر" });
        // Only the new user's task is expected: the first user's task, still in the database, must
        // not show.
        Assert.Equal(["مهمة عمر"], (await scope.ServiceProvider.GetRequiredService<TaskService>().GetAllAsync()).Select(t => t.Title));
    }

    [Fact]
    public async Task ADeletedAccountLeavesNoDataAndOthersKeepTheirs()
    {
        using var h = new AppHarness();
        var db = h.Get<AppDbContext>();
        var other = new User { Name = "عمر", Email = "omar@example.com" };
        db.Users.Add(other);
        await db.SaveChangesAsync();
        db.Tasks.Add(new TaskItem { Title = "مهمة عمر", UserId = other.Id });
        await db.SaveChangesAsync();
        await h.Get<TaskService>().AddAsync(new TaskItem { Title = "مهمة سارة" });
        await h.Get<StickyNoteService>().AddAsync("#FDE68A", 0, 0);
        h.Get<TaskService>().RefreshTrackedData();

        await h.Get<AuthService>().DeleteAccountAsync(h.User);

        // The checks read through the separate context FreshDb gives, so they see what deletion
        // actually saved.
        using var saved = h.FreshDb();
        Assert.Equal(["عمر"], saved.Users.Select(u => u.Name));
        Assert.Equal(["مهمة عمر"], saved.Tasks.Select(t => t.Title));
        // The deleted user's sticky note must be gone as well, and there was only one note in all.
        Assert.Empty(saved.StickyNotes);
    }

    [Fact]
    public async Task WithoutAServerAccountThePasswordIsResetOnThisDevice()
    {
        using var h = new AppHarness();
        var auth = h.Get<AuthService>();
        // Hash returns the hash and salt that login later checks the password against.
        var (hash, salt) = PasswordHasher.Hash(Password);
        h.User.PasswordHash = hash;
        h.User.PasswordSalt = salt;
        await h.Get<AppDbContext>().SaveChangesAsync();

        // With no server account, the reset below is done on this device.
        Assert.False(await auth.HasServerAccountAsync(h.User.Email));
        // A password this short is refused.
        Assert.False((await auth.ResetPasswordAsync(h.User.Email, "short")).Success);
        // The email is given in upper case and still matches, so the lookup ignores case.
        Assert.True((await auth.ResetPasswordAsync(h.User.Email.ToUpperInvariant(), "new-secret-456")).Success);

        // Once the password is reset, the old one no longer logs in.
        Assert.False((await auth.LoginAsync(h.User.Email, Password)).Success);
        Assert.True((await auth.LoginAsync(h.User.Email, "new-secret-456")).Success);
    }
}
