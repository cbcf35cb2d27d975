using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Threading;
using CommunityToolkit.Mvvm.ComponentModel;
using TaskManager.Models;

namespace TaskManager.Services;

/// <summary>
/// The user's Rooms connection state, polled from the server every 30s.
/// It is self-healing: when an owner removes this user from a group (status 403 removed),
/// the client generates a fresh personal code, reconnects to it, and resumes normal work.
/// </summary>
public partial class RoomMembershipService : ObservableObject
{
    private readonly SharedNotesConfigService _configService;
    private readonly UserSession _session;
    private readonly RoomSyncService _roomSync;
    private readonly DispatcherTimer _timer;
    private bool _started;

    /// <summary>Raised when the client just switched its active room for a self-healing
    /// reason (removal).</summary>
    public event Action? ActiveRoomChangedExternally;

    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(IsConnectedToOthers))]
    [NotifyPropertyChangedFor(nameof(ShowOwnerPanel))]
    [NotifyPropertyChangedFor(nameof(ShowGuestPanel))]
    private bool _isOwner;
    [ObservableProperty] private string? _ownerName;
    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(IsConnectedToOthers))]
    private int _memberCount;
    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(IsConnectedToOthers))]
    [NotifyPropertyChangedFor(nameof(ShowOwnerPanel))]
    [NotifyPropertyChangedFor(nameof(ShowGuestPanel))]
    private bool _isBlocked;      // user was removed
    [ObservableProperty] private string? _blockedMessage;
    [ObservableProperty] private bool _isRefreshing;

    public bool IsLoggedIn => _roomSync.IsLoggedIn;

    public ObservableCollection<RoomMemberDto> Members { get; } = new();

    public RoomMembershipService(
        SharedNotesConfigService configService,
        UserSession session,
        RoomSyncService roomSync)
    {
        _configService = configService;
        _session = session;
        _roomSync = roomSync;

        _timer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(30) };
        _timer.Tick += async (_, _) => await RefreshAsync();
    }

    /// <summary>
    /// Only the first call starts the timer and runs an immediate refresh; later calls do nothing.
    /// </summary>
    public void Start()
    {
        if (_started) return;
        _started = true;
        _timer.Start();
        // Not awaited, so the first status shows at once instead of after the first 30-second
        // tick.
        _ = RefreshAsync();
    }

    /// <summary>
    /// At least two members means this user plus one other.
    /// </summary>
    public bool IsConnectedToOthers => !IsBlocked && MemberCount >= 2;
    public bool ShowOwnerPanel => IsOwner && !IsBlocked;
    public bool ShowGuestPanel => !IsOwner && !IsBlocked;

    /// <summary>
    /// 32 symbols with I, O, 0 and 1 left out.
    /// </summary>
    private const string CodeAlphabet = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789";

    /// <summary>The room code the user currently owns/points to — live from config.</summary>
    private string? CurrentRoomCode()
    {
        var config = _configService.Load();
        // Null means "not in a room": sync is off or no code is set, and callers then reset or do
        // nothing.
        if (!config.DataSyncEnabled || string.IsNullOrWhiteSpace(config.RoomCode)) return null;
        return config.RoomCode.Trim();
    }

    public async Task RefreshAsync()
    {
        var roomCode = CurrentRoomCode();
        if (roomCode == null || !IsLoggedIn)
        {
            Reset();
            return;
        }

        // Cleared in finally so the flag also drops if applying the result throws.
        IsRefreshing = true;
        try
        {
            // Polling goes through join rather than status, so each refresh also joins the room;
            // both calls return the room status.
            var (outcome, status) = await _roomSync.JoinAsync(roomCode);
            Apply(outcome, status);
        }
        finally
        {
            IsRefreshing = false;
        }
    }

    /// <summary>
    /// Outcomes other than Success-with-status and Removed change nothing, so a network error keeps
    /// the last known values.
    /// </summary>
    private void Apply(RoomCallOutcome outcome, RoomStatusDto? status)
    {
        if (outcome is RoomCallOutcome.Success && status != null)
        {
            IsOwner = status.IsOwner;
            OwnerName = status.OwnerName;
            MemberCount = status.MemberCount;
            IsBlocked = false;
            BlockedMessage = null;
            return;
        }

        // 403 removed → self-heal: get a new individual code, reconnect, continue.
        if (outcome == RoomCallOutcome.Removed)
        {
            // Stays set until a later refresh succeeds on the new code and clears it.
            IsBlocked = true;
            BlockedMessage = "تم إلغاء عضويتك من هذه المجموعة من قِبل مالكها.";
            MemberCount = 0;
            RecoverFromRemoval();
        }
    }

    /// <summary>
    /// Immediately switches to an individual code (a fresh random one when the own code
    /// is missing or is the rejected one), persists it as both active and own, and refreshes.
    /// </summary>
    private void RecoverFromRemoval()
    {
        var config = _configService.Load();
        var blockedCode = config.RoomCode.Trim();
        var ownCode = config.OwnRoomCode.Trim();

        // Must be a different code than the one that was just rejected. Generated at
        // random the moment of removal.
        if (string.IsNullOrWhiteSpace(ownCode) || ownCode == blockedCode)
        {
            ownCode = GenerateFallbackCode();
        }

        // Stored as both active and own, so the new code is also the one reused after any later
        // removal.
        config.RoomCode = ownCode;
        config.OwnRoomCode = ownCode;
        _configService.Save(config);

        // Notify listeners that the active room has changed.
        ActiveRoomChangedExternally?.Invoke();

        // Reconnect to the new code right away.
        _ = RefreshAsync();
    }

    private static string GenerateFallbackCode()
    {
        var bytes = System.Security.Cryptography.RandomNumberGenerator.GetBytes(8);
        var chars = new char[8];
        // 256 is an exact multiple of 32, so every symbol is equally likely; byte 200 gives 200 %
        // 32 = 8, which is 'J'.
        for (var i = 0; i < 8; i++) chars[i] = CodeAlphabet[bytes[i] % CodeAlphabet.Length];
        return new string(chars);
    }

    private void Reset()
    {
        IsOwner = false;
        OwnerName = null;
        MemberCount = 0;
        IsBlocked = false;
        BlockedMessage = null;
        Members.Clear();
    }

    public async Task<bool> LeaveAsync()
    {
        var roomCode = CurrentRoomCode();
        if (roomCode == null) return false;
        var ok = await _roomSync.LeaveAsync(roomCode);
        if (ok) Reset();
        return ok;
    }

    public async Task LoadMembersAsync()
    {
        var roomCode = CurrentRoomCode();
        // Only the owner's member list is loaded.
        if (roomCode == null || !IsOwner) return;
        var members = await _roomSync.GetMembersAsync(roomCode);
        Members.Clear();
        foreach (var m in members) Members.Add(m);
    }

    public async Task<bool> RemoveMemberAsync(int memberId)
    {
        var roomCode = CurrentRoomCode();
        if (roomCode == null) return false;
        var removed = await _roomSync.RemoveMemberAsync(roomCode, memberId);
        if (removed)
        {
            // Drops the member locally right away, then refreshes so MemberCount follows the
            // server.
            var existing = Members.FirstOrDefault(m => m.Id == memberId);
            if (existing != null) Members.Remove(existing);
            await RefreshAsync();
        }
        return removed;
    }
}
