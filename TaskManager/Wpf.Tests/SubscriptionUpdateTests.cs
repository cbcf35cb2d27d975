/*
 * Runs SubscriptionService, LicenseCache and UpdateService against the server shared by the Server
 * collection. ControlAsync changes what that server holds, and Offline cuts it off. One test
 * follows a user from expired to active and back, checking that the online status and
 * LicenseCache's offline verdict agree. One sends a payment receipt. One registers a newer build
 * and follows it through check, download, and the hash and size checks.
 */
using System.Security.Cryptography;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>
/// SubscriptionService with LicenseCache, and UpdateService, against the stand-in. The lock is
/// SubscriptionViewModel's rule (state "expired" locks; a DispatcherTimer keeps the view model out
/// of reach here) online, and LicenseCache's verdict offline.
/// </summary>
[Collection("Server")]
public class SubscriptionUpdateTests(ServerFixture server)
{
    [Fact]
    public async Task TheSubscriptionStatusLocksOnlineAndItsLastAnswerDecidesOffline()
    {
        using var app = new AppHarness();
        var subscriptions = app.Get<SubscriptionService>();
        var cache = app.Get<LicenseCache>();
        var email = app.User.Email;

        // A new user with no subscription comes back expired, and the cache already holds that
        // answer after the one call.
        var status = await subscriptions.GetStatusAsync(email, app.User.Name);
        Assert.Equal(("expired", false), (status.State, status.Active));
        Assert.Equal(LicenseVerdictKind.Expired, cache.Evaluate(email).Kind);

        await server.ControlAsync("subscriptions", new { email, plan_id = "professional-monthly", expires_at = DateTime.UtcNow.AddDays(30).ToString("O") });
        // The status is asked for with the uppercased address, yet the cache lookup with the
        // original address on the next lines sees the new answer.
        status = await subscriptions.GetStatusAsync(email.ToUpperInvariant(), app.User.Name);
        // PlanTiers.For maps the plan id "professional-monthly" to its tier "professional".
        Assert.Equal(("active", true, "professional"), (status.State, status.Active, PlanTiers.For(status.PlanId)));
        Assert.False(cache.Evaluate(email).IsLocked);

        using (server.Offline())
        {
            // The short timeout makes the offline call fail quickly instead of waiting out the
            // default.
            await Assert.ThrowsAnyAsync<HttpRequestException>(() => subscriptions.GetStatusAsync(email, null, TimeSpan.FromSeconds(5)));
            // A newly built LicenseCache, not the resolved one, still unlocks, so the last online
            // answer outlives the instance that got it.
            Assert.False(new LicenseCache().Evaluate(email).IsLocked);
        }

        // An expiry one day in the past turns the same user back to expired.
        await server.ControlAsync("subscriptions", new { email, plan_id = "standard-monthly", expires_at = DateTime.UtcNow.AddDays(-1).ToString("O") });
        Assert.Equal("expired", (await subscriptions.GetStatusAsync(email)).State);
        using (server.Offline())
            Assert.Equal(LicenseVerdictKind.Expired, new LicenseCache().Evaluate(email).Kind);
    }

    [Fact]
    public async Task ASentPaymentProofStaysPendingAndTheAccountLocked()
    {
        using var app = new AppHarness();
        var subscriptions = app.Get<SubscriptionService>();
        var receipt = Path.Combine(TestEnvironment.Root, "receipt-" + Guid.NewGuid().ToString("N") + ".png");
        await File.WriteAllBytesAsync(receipt, [0x89, 0x50, 0x4E, 0x47]);
        var plan = (await subscriptions.GetPlansAsync()).Plans[0];

        // SubmitProofAsync returns null here for an accepted upload.
        Assert.Null(await subscriptions.SubmitProofAsync(app.User.Email, app.User.Name, plan.Id, receipt));

        var status = await subscriptions.GetStatusAsync(app.User.Email, app.User.Name);
        // A sent proof is only pending, so the state stays expired.
        Assert.Equal(("expired", "pending"), (status.State, status.LatestProof?.Status));
    }

    [Fact]
    public async Task ARegisteredUpdateIsFoundDownloadedAndChecked()
    {
        using var app = new AppHarness();
        var updates = app.Get<UpdateService>();
        var timeout = TimeSpan.FromSeconds(10);
        // Before any build is registered, the check reports up to date.
        Assert.Equal(UpdateCheckKind.UpToDate, (await updates.CheckDetailedAsync(timeout, true)).Kind);

        var current = Version.Parse(UpdateService.CurrentVersion);
        // One build above the running version, so the check must see it as newer.
        var version = $"{current.Major}.{current.Minor}.{current.Build + 1}";
        // Random bytes give the file a hash and size that no other file in the run shares.
        var file = RandomNumberGenerator.GetBytes(200_000);
        await server.ControlAsync("updates", new { version, notes = "إصلاحات", file_base64 = Convert.ToBase64String(file) });

        var check = await updates.CheckDetailedAsync(timeout, true);
        Assert.Equal(UpdateCheckKind.Available, check.Kind);
        var info = check.Info!;
        Assert.Equal((version, "إصلاحات", file.LongLength), (info.Version, info.Notes, info.Size));
        // The plain CheckAsync finds the same update as the detailed check.
        Assert.Equal(info.Id, (await updates.CheckAsync(timeout))!.Id);

        var progress = new List<double>();
        var path = await updates.DownloadAsync(info, new SyncProgress(progress.Add));
        Assert.Equal(file, await File.ReadAllBytesAsync(path));
        // The last progress value reaches 1.0 once the whole file is in.
        Assert.Equal(1.0, progress.Last());

        // A registration whose hash or size isn't the file's is refused, and a bad file not kept.
        var wrongHash = new UpdateInfo { Id = info.Id, Version = version, Size = info.Size, Sha256 = Convert.ToHexString(SHA256.HashData([1, 2, 3])) };
        // The hash is of three other bytes, so the downloaded file can't match it.
        await Assert.ThrowsAsync<InvalidDataException>(() => updates.DownloadAsync(wrongHash, new SyncProgress(_ => { })));
        // Afterwards no file is left at the path the good download returned.
        Assert.False(File.Exists(path));
        var wrongSize = new UpdateInfo { Id = info.Id, Version = version, Size = info.Size + 1, Sha256 = info.Sha256 };
        // A size one byte off is refused as well, even with the right hash.
        await Assert.ThrowsAsync<InvalidDataException>(() => updates.DownloadAsync(wrongSize, new SyncProgress(_ => { })));

        using (server.Offline())
        {
            // Offline, the detailed check reports Failed while CheckAsync just returns null.
            Assert.Equal(UpdateCheckKind.Failed, (await updates.CheckDetailedAsync(timeout, true)).Kind);
            Assert.Null(await updates.CheckAsync(timeout));
        }
        UpdateService.CleanupOldDownloads();
    }

    /// <summary>Reports on the caller's thread, unlike Progress&lt;T&gt;.</summary>
    private sealed class SyncProgress(Action<double> report) : IProgress<double>
    {
        /// <summary>
        /// Progress&lt;T&gt; would post reports to a synchronization context, so the list could
        /// still be filling after DownloadAsync returns. Calling directly makes it complete by
        /// then.
        /// </summary>
        public void Report(double value) => report(value);
    }
}
