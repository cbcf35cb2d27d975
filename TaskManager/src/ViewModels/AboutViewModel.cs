/*
 * Backs an about screen: it exposes fixed app and contact strings plus the current version, runs a
 * manual update check that reports its outcome through UpdateStatus, and offers a choice between
 * opening WhatsApp and showing the contact number. IsChecking keeps the update command from
 * running twice at once. RevealedContact stays null until the user asks for the number or opening
 * WhatsApp fails, and CopyContact does nothing until then.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using TaskManager.Services;
using TaskManager.Views.Dialogs;
using System.Diagnostics;
using WpfClipboard = System.Windows.Clipboard;

namespace TaskManager.ViewModels;

public partial class AboutViewModel : ObservableObject
{
    private readonly UpdateService _updateService;

    public string AppName => "TaskManager";
    public string DeveloperName => "سامي ناصر";
    public string WhatsAppNumber => "+15550100123";

    public string Version => UpdateService.CurrentVersion;

    [ObservableProperty] private bool _isChecking;
    [ObservableProperty] private string _updateStatus = string.Empty;
    [ObservableProperty] private string? _revealedContact;

    public AboutViewModel(UpdateService updateService)
    {
        _updateService = updateService;
    }

    [RelayCommand]
    private async Task CheckForUpdatesAsync()
    {
        // A second invocation while a check is running returns at once; the finally block below
        // resets the flag even when the check or install throws.
        if (IsChecking) return;
        IsChecking = true;
        UpdateStatus = "جارٍ التحقق من التحديثات...";
        try
        {
            var check = await _updateService.CheckDetailedAsync(timeout: TimeSpan.FromSeconds(10), ignoreAttemptLimit: true);

            switch (check.Kind)
            {
                case UpdateCheckKind.UpToDate:
                    UpdateStatus = $"أنت تستخدم أحدث إصدار متوفر (v{Version}).";
                    break;

                case UpdateCheckKind.Available:
                    UpdateStatus = $"يتوفر إصدار جديد (v{check.Info!.Version}) — جارٍ تنزيله وتثبيته...";
                    // Installation is handed to the App instance; on success the "downloading"
                    // status is left as is, and only a failed install replaces it.
                    var installed = await ((App)System.Windows.Application.Current).InstallUpdateAsync(check.Info);
                    if (!installed)
                        UpdateStatus = "تعذّر تنزيل التحديث، حاول مرة أخرى لاحقًا.";
                    break;

                // Every other result kind is reported to the user as a connection failure.
                default:
                    UpdateStatus = "تعذّر الاتصال بالخادم للتحقق من التحديثات، تأكد من اتصالك بالإنترنت.";
                    break;
            }
        }
        finally
        {
            IsChecking = false;
        }
    }

    [RelayCommand]
    private async Task ContactWhatsAppAsync()
    {
        // Ask instead of silently opening wa.me — many users have no WhatsApp
        // account/app, and even with one they may just want to copy the number.
        var choice = await MaterialDesignThemes.Wpf.DialogHost.Show(new WhatsAppChoiceDialog(), "RootDialog") as string;
        // The dialog result is read as a string, so a dismissed dialog (null) or any other value
        // matches no case and nothing happens.
        switch (choice)
        {
            case "whatsapp":
                TryOpenWhatsApp();
                break;
            case "number":
                RevealedContact = WhatsAppNumber;
                break;
        }
    }

    [RelayCommand]
    private void CopyContact()
    {
        if (!string.IsNullOrEmpty(RevealedContact))
            WpfClipboard.SetText(RevealedContact);
    }

    private void TryOpenWhatsApp()
    {
        try
        {
            // The leading plus sign is stripped to build the WhatsApp link, and the shell opens it
            // with whatever handler is registered; if starting it throws, the number is shown
            // instead.
            Process.Start(new ProcessStartInfo($"https://wa.me/{WhatsAppNumber.TrimStart('+')}") { UseShellExecute = true });
        }
        catch
        {
            RevealedContact = WhatsAppNumber;
        }
    }
}
