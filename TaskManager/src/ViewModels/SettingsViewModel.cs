using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MaterialDesignThemes.Wpf;
using Microsoft.Win32;
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.Views.Dialogs;

namespace TaskManager.ViewModels;

/// <summary>
/// The settings page: the signed-in user's profile, starting with Windows, the PIN lock, room
/// sharing, the AI assistant and the floating widgets. Each setting is saved as soon as it
/// changes; the profile is saved by <see cref="SaveProfileCommand"/>.
/// </summary>
public partial class SettingsViewModel : ObservableObject
{
    private readonly UserSession _session;
    private readonly AuthService _authService;
    private readonly StartupRegistryService _startupRegistry;
    private readonly StartupSettingsService _startupSettings;
    private readonly SecuritySettingsService _securitySettings;
    private readonly SharedNotesConfigService _sharedNotesConfig;
    private readonly AiChatSettingsService _aiChatSettings;
    private readonly TaskWidgetWindowManager _widgetManager;

    /// <summary>A picture chosen since the last save; null keeps the stored one.</summary>
    private string? _pickedPicturePath;

    [ObservableProperty] private string _profileName;
    [ObservableProperty] private string _profileEmail;
    [ObservableProperty] private string? _profilePicturePath;
    [ObservableProperty] private string? _profileMessage;

    [ObservableProperty] private bool _appAutoStart;
    [ObservableProperty] private bool _widgetAutoStart;

    [ObservableProperty] private bool _pinLockEnabled;
    [ObservableProperty] private int _idleLockMinutes;

    [ObservableProperty] private bool _dataSyncEnabled;
    [ObservableProperty] private string _roomCode;
    [ObservableProperty] private string _ownRoomCode;
    [ObservableProperty] private TaskSharingMode _sharingMode;

    [ObservableProperty] private string _aiModel;
    [ObservableProperty] private bool _aiRequireConfirmation;

    /// <summary>Raised after the profile was saved, with the saved values in the Profile* properties.</summary>
    public event Action? ProfileSaved;

    /// <summary>Raised after the PIN or the idle minutes changed, so that the idle lock follows at once.</summary>
    public event Action? SecurityChanged;

    public List<int> IdleLockMinuteOptions { get; } = new() { 1, 2, 5, 10, 15, 30, 60 };
    public List<TaskSharingMode> SharingModeOptions { get; } = Enum.GetValues<TaskSharingMode>().ToList();

    /// <summary>The room's status, members and leaving, for the owner and guest panels.</summary>
    public RoomMembershipService Room { get; }

    /// <summary>The configured widgets, open or closed.</summary>
    public ObservableCollection<WidgetConfig> Widgets { get; }

    public SettingsViewModel(
        UserSession session,
        AuthService authService,
        StartupRegistryService startupRegistry,
        StartupSettingsService startupSettings,
        SecuritySettingsService securitySettings,
        SharedNotesConfigService sharedNotesConfig,
        AiChatSettingsService aiChatSettings,
        TaskWidgetWindowManager widgetManager,
        TaskWidgetSettingsService widgetSettings,
        RoomMembershipService room)
    {
        _session = session;
        _authService = authService;
        _startupRegistry = startupRegistry;
        _startupSettings = startupSettings;
        _securitySettings = securitySettings;
        _sharedNotesConfig = sharedNotesConfig;
        _aiChatSettings = aiChatSettings;
        _widgetManager = widgetManager;
        Room = room;
        Widgets = new(widgetSettings.Load().Widgets);

        // Backing fields are set directly, so loading saves nothing back.
        var user = session.CurrentUser;
        _profileName = user?.Name ?? string.Empty;
        _profileEmail = user?.Email ?? string.Empty;
        _profilePicturePath = user?.ProfilePicturePath;

        // The Run key is what Windows reads, so it is the source of truth here.
        _appAutoStart = startupRegistry.IsAppAutoStartOn;
        _widgetAutoStart = startupRegistry.IsWidgetAutoStartOn;

        var security = securitySettings.Load();
        _pinLockEnabled = security.PinLockEnabled;
        _idleLockMinutes = security.IdleLockMinutes;

        var sharing = sharedNotesConfig.Load();
        _dataSyncEnabled = sharing.DataSyncEnabled;
        _roomCode = sharing.RoomCode;
        _ownRoomCode = sharing.OwnRoomCode;
        _sharingMode = sharing.SharingMode;

        var ai = aiChatSettings.Load();
        _aiModel = ai.Model;
        _aiRequireConfirmation = ai.RequireConfirmation;
    }

    [RelayCommand]
    private void PickProfilePicture()
    {
        var dialog = new OpenFileDialog
        {
            Title = "اختر صورة الملف الشخصي",
            Filter = "الصور|*.jpg;*.jpeg;*.png;*.bmp;*.webp",
        };
        if (dialog.ShowDialog() != true) return;
        _pickedPicturePath = dialog.FileName;
        ProfilePicturePath = dialog.FileName;
    }

    /// <summary>
    /// A changed email is saved first; if the server or another account refuses it, nothing is
    /// saved and the refusal is shown.
    /// </summary>
    [RelayCommand]
    private async Task SaveProfileAsync()
    {
        var user = _session.CurrentUser;
        if (user is null) return;
        if (string.IsNullOrWhiteSpace(ProfileName))
        {
            ProfileMessage = "الاسم مطلوب";
            return;
        }

        try
        {
            var email = ProfileEmail.Trim();
            if (!string.Equals(email, user.Email, StringComparison.OrdinalIgnoreCase))
            {
                var result = await _authService.ChangeEmailAsync(user, email);
                if (!result.Success)
                {
                    ProfileMessage = result.ErrorMessage;
                    return;
                }
            }

            await _authService.UpdateProfileAsync(user, ProfileName, _pickedPicturePath);
        }
        catch (Exception ex)
        {
            ProfileMessage = "تعذّر حفظ الملف الشخصي: " + ex.Message;
            return;
        }

        _pickedPicturePath = null;
        ProfileName = user.Name;
        ProfileEmail = user.Email;
        ProfilePicturePath = user.ProfilePicturePath;
        ProfileMessage = "تم الحفظ";
        ProfileSaved?.Invoke();
        _session.NotifyProfileUpdated();
    }

    partial void OnAppAutoStartChanged(bool value)
    {
        _startupRegistry.SetAppAutoStart(value);
        SaveStartupSettings();
    }

    partial void OnWidgetAutoStartChanged(bool value)
    {
        _startupRegistry.SetWidgetAutoStart(value);
        SaveStartupSettings();
    }

    private void SaveStartupSettings() =>
        _startupSettings.Save(new StartupSettings { AppAutoStart = AppAutoStart, WidgetAutoStart = WidgetAutoStart });

    /// <summary>The PIN is stored only after the dialog closed with a valid, confirmed PIN.</summary>
    [RelayCommand]
    private async Task SetPinAsync()
    {
        var dialog = new SetPinDialog();
        var result = await DialogHost.Show(dialog, "RootDialog");
        if (result is not true || string.IsNullOrEmpty(dialog.Pin)) return;
        _securitySettings.SetPin(dialog.Pin);
        PinLockEnabled = true;
        SecurityChanged?.Invoke();
    }

    [RelayCommand]
    private void DisablePin()
    {
        _securitySettings.DisablePin();
        PinLockEnabled = false;
        SecurityChanged?.Invoke();
    }

    partial void OnIdleLockMinutesChanged(int value)
    {
        var settings = _securitySettings.Load();
        settings.IdleLockMinutes = value;
        _securitySettings.Save(settings);
        SecurityChanged?.Invoke();
    }

    partial void OnDataSyncEnabledChanged(bool value) => SaveSharing(c => c.DataSyncEnabled = value);
    partial void OnRoomCodeChanged(string value) => SaveSharing(c => c.RoomCode = (value ?? string.Empty).Trim());
    partial void OnOwnRoomCodeChanged(string value) => SaveSharing(c => c.OwnRoomCode = (value ?? string.Empty).Trim());
    partial void OnSharingModeChanged(TaskSharingMode value) => SaveSharing(c => c.SharingMode = value);

    private void SaveSharing(Action<SharedNotesConfig> change)
    {
        // Loaded again, and only the changed field written, so that what was written elsewhere
        // since the page opened (the codes RoomMembershipService sets after a removal) is kept.
        var config = _sharedNotesConfig.Load();
        change(config);
        _sharedNotesConfig.Save(config);
    }

    [RelayCommand]
    private Task LoadRoomMembersAsync() => Room.LoadMembersAsync();

    [RelayCommand]
    private async Task RemoveRoomMemberAsync(RoomMemberDto member)
    {
        var confirmed = await DialogHost.Show(new ConfirmDialog("هل تريد إزالة \"" + member.Name + "\" من غرفتك؟"), "RootDialog");
        if (confirmed is true) await Room.RemoveMemberAsync(member.Id);
    }

    /// <summary>The poll joins the room code again, so a guest who left goes back to their own room.</summary>
    [RelayCommand]
    private async Task LeaveRoomAsync()
    {
        if (await Room.LeaveAsync()) RoomCode = OwnRoomCode;
    }

    partial void OnAiModelChanged(string value) => SaveAiSettings();
    partial void OnAiRequireConfirmationChanged(bool value) => SaveAiSettings();

    private void SaveAiSettings()
    {
        // A blank model is not saved; the loader's default applies instead.
        if (string.IsNullOrWhiteSpace(AiModel)) return;
        _aiChatSettings.Save(new AiChatSettings { Model = AiModel.Trim(), RequireConfirmation = AiRequireConfirmation });
    }

    /// <summary>AddNew saves the new widget and opens its window.</summary>
    [RelayCommand]
    private void AddWidget() => Widgets.Add(_widgetManager.AddNew());

    [RelayCommand]
    private void RenameWidget(WidgetConfig widget) => _widgetManager.Rename(widget.Id, widget.Name);

    /// <summary>Closes the widget's window and keeps its configuration, so it opens again with the others.</summary>
    [RelayCommand]
    private void CloseWidget(WidgetConfig widget) => _widgetManager.Close(widget.Id);
}
