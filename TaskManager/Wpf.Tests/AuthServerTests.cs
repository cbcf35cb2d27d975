/*
 * Tests of AuthService against the server that ServerFixture runs. They cover registering and
 * logging in across devices, refusing unknown and unverified accounts, recovering a password with
 * a server-sent code, taking profile changes from the server, falling back to the local password
 * offline, and moving an offline account to the server. The "Server" collection shares one
 * fixture, and xUnit runs that collection's tests one at a time. Each AppHarness stands for a
 * device with a database of its own.
 */
using System.Net.Http.Json;
using System.Text.Json.Nodes;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>AuthService through ServerAuthClient against the stand-in, and its fallbacks without it.</summary>
[Collection("Server")]
public class AuthServerTests(ServerFixture server)
{
    private const string Password = "secret-123";

    [Fact]
    public async Task RegisterThenLogInHereAndOnAnotherDevice()
    {
        string email;
        using (var app = new AppHarness(userName: null))
        {
            var auth = app.Get<AuthService>();
            // The name is padded with spaces, and the second device later gets it back trimmed.
            email = (await ServerFixture.SignUpAsync(app, " منى ", Password)).Email;
            // An upper-cased email is still found on the server.
            Assert.True(await auth.EmailExistsOnServerAsync(email.ToUpperInvariant()));
            // Registering an email the server already holds fails.
            Assert.False((await auth.RegisterAsync("منى", email, Password, null)).Success);

            Assert.False((await auth.LoginAsync(email, "wrong-password")).Success);
            // A leading space and upper case are accepted, so the email is trimmed and compared
            // without case.
            var login = await auth.LoginAsync(" " + email.ToUpperInvariant(), Password);
            Assert.True(login.Success, login.ErrorMessage);
            // A server login is expected to leave an access token on the local user.
            Assert.False(string.IsNullOrEmpty(login.User!.ServerAccessToken));
        }

        // A device that never saw the account makes its local user from the server's answer.
        using (var device = new AppHarness(userName: null))
        {
            var login = await device.Get<AuthService>().LoginAsync(email, Password);
            Assert.True(login.Success, login.ErrorMessage);
            Assert.Equal("منى", login.User!.Name);
            Assert.False(string.IsNullOrEmpty(login.User.ServerAccessToken));
            using var db = device.FreshDb();
            // The new device now holds exactly one user row, with the account's email.
            Assert.Equal(email, db.Users.Single().Email);
        }
    }

    [Fact]
    public async Task LoginRefusesUnknownAndUnverifiedAccounts()
    {
        using var app = new AppHarness(userName: null);
        var auth = app.Get<AuthService>();
        // A fresh GUID gives an email no account on the server uses.
        var email = Guid.NewGuid().ToString("N") + "@example.com";
        Assert.False((await auth.LoginAsync(email, Password)).Success);

        // The fixture's control endpoint creates an account that is not verified.
        await server.ControlAsync("accounts/unverified", new { email, password = Password });
        var login = await auth.LoginAsync(email, Password);
        Assert.False(login.Success);
        // The refusal must carry a specific Arabic error text, not just a failure.
        Assert.Contains("غير مُفعّل", login.ErrorMessage);
    }

    [Fact]
    public async Task APasswordIsRecoveredWithTheCodeTheServerSent()
    {
        using var app = new AppHarness(userName: null);
        var auth = app.Get<AuthService>();
        var email = (await ServerFixture.SignUpAsync(app, "ندى", Password)).Email;

        Assert.True(await auth.RequestServerRecoveryAsync(email));
        // The code is read from the fixture's test endpoint instead of from a mailbox.
        var sent = await server.Http.GetFromJsonAsync<JsonNode>("/__test/recovery-code?email=" + Uri.EscapeDataString(email));
        // Verifying the code yields a token, which completing the recovery then needs.
        var token = await auth.VerifyServerRecoveryAsync(email, sent!["code"]!.GetValue<string>());
        Assert.NotNull(token);
        Assert.True((await auth.CompleteServerRecoveryAsync(email, token, "new-secret-456")).Success);

        Assert.True((await auth.LoginAsync(email, "new-secret-456")).Success);
    }

    [Fact]
    public async Task ASignInTakesTheNameAndPictureTheServerKeeps()
    {
        using var here = new AppHarness(userName: null);
        var user = await ServerFixture.SignUpAsync(here, "هدى", Password);
        using (var device = new AppHarness(userName: null))
        {
            var elsewhere = (await device.Get<AuthService>().LoginAsync(user.Email, Password)).User!;
            var picture = Path.Combine(TestEnvironment.Root, Guid.NewGuid().ToString("N") + ".png");
            File.WriteAllBytes(picture, [1, 2, 3]);
            // The profile change is made on the second device and stored on the server, picture
            // included.
            await device.Get<AuthService>().UpdateProfileAsync(elsewhere, "هدى علي", picture);
        }

        // Back on the first device, whose services keep its own database.
        var login = await here.Get<AuthService>().LoginAsync(user.Email, Password);
        Assert.Equal("هدى علي", login.User!.Name);
        // The picture bytes are expected at the local path the login set.
        Assert.Equal([1, 2, 3], File.ReadAllBytes(login.User.ProfilePicturePath!));
    }

    [Fact]
    public async Task WithoutTheServerTheLocalPasswordDecides()
    {
        using var app = new AppHarness(userName: null);
        var auth = app.Get<AuthService>();
        var user = await ServerFixture.SignUpAsync(app, "سلمى", Password);
        var token = user.ServerAccessToken;

        // While the Offline scope lasts, the server cannot be reached, so login falls back to the
        // locally stored hash.
        using (server.Offline())
        {
            var login = await auth.LoginAsync(user.Email, Password);
            Assert.True(login.Success, login.ErrorMessage);
            // The token from the earlier online sign-up is kept through the offline login.
            Assert.Equal(token, login.User!.ServerAccessToken);
            Assert.False((await auth.LoginAsync(user.Email, "wrong-password")).Success);
        }
    }

    [Fact]
    public async Task AnAccountMadeOfflineMovesToTheServerLater()
    {
        using var app = new AppHarness(userName: null);
        var auth = app.Get<AuthService>();
        var email = Guid.NewGuid().ToString("N") + "@example.com";
        AuthResult registered;
        // Registering offline succeeds on the device alone and leaves no token.
        using (server.Offline()) registered = await auth.RegisterAsync("هالة", email, Password, null);
        Assert.True(registered.Success, registered.ErrorMessage);
        Assert.Null(registered.User!.ServerAccessToken);
        Assert.False(await auth.EmailExistsOnServerAsync(email));

        // EnsureMigratedAsync creates the server account from the local user and the password, and
        // stores the token it gets.
        await auth.EnsureMigratedAsync(registered.User, Password);

        Assert.False(string.IsNullOrEmpty(registered.User.ServerAccessToken));
        Assert.True(await auth.EmailExistsOnServerAsync(email));
        Assert.True((await auth.LoginAsync(email, Password)).Success);
    }
}
