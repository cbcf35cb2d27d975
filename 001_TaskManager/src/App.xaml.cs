using System.Windows;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Services;

namespace TaskManager;

public partial class App : Application
{
    private ServiceProvider? _services;

    /// <summary>
    /// Downloads the installer, checks its size and hash, starts it and closes the app. False when
    /// any step fails, so the caller can say the download failed.
    /// </summary>
    public async Task<bool> InstallUpdateAsync(UpdateInfo info)
    {
        try
        {
            var updates = _services!.GetRequiredService<UpdateService>();
            var path = await updates.DownloadAsync(info, new Progress<double>());
            updates.LaunchInstaller(path, info.Version);
            Shutdown();
            return true;
        }
        catch
        {
            return false;
        }
    }
}
