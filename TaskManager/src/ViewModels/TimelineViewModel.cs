/*
 * Builds a date-grouped task timeline for a view. LoadAsync reads the local tasks and, when data
 * sync is on, appends remote tasks whose RemoteId no local task carries. It then stores them in
 * _allTasks and calls RebuildGroups. RebuildGroups buckets the tasks that have a due date by day,
 * week, month or year, according to CurrentViewMode. It flags each bucket against today's bucket
 * and refills Groups, and SetViewMode reruns it when the mode changes. Until LoadAsync finishes,
 * _allTasks is empty, so any rebuild yields no groups and HasNoEvents becomes true.
 */
using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using TaskManager.Models;
using TaskManager.Services;

namespace TaskManager.ViewModels;

public partial class TimelineViewModel : ObservableObject
{
    private readonly TaskService         _taskService;
    private readonly GroupSyncService    _groupSyncService;
    private readonly SharedNotesConfigService _syncConfigService;
    private readonly UserSession         _session;

    // ---------------------------------------------------------------------------
    // Observable state
    // ---------------------------------------------------------------------------

    /// <summary>Grouped timeline rows displayed by the view.</summary>
    public ObservableCollection<TaskTimelineGroup> Groups { get; } = new();

    /// <summary>
    /// Set by RebuildGroups whenever Groups ends up empty, including before any load.
    /// </summary>
    [ObservableProperty] private bool _hasNoEvents;

    /// <summary>
    /// Any value other than Week, Month or Year falls to the day-by-day branches in RebuildGroups.
    /// </summary>
    [ObservableProperty] private TimelineViewMode _currentViewMode;

    // ---------------------------------------------------------------------------
    // Commands
    // ---------------------------------------------------------------------------

    [RelayCommand]
    private void SetViewMode(TimelineViewMode mode)
    {
        // Skips a needless clear-and-refill of Groups when the mode is unchanged.
        if (CurrentViewMode == mode)
            return;
        // Must be assigned before RebuildGroups, which reads CurrentViewMode to pick key and label
        // functions.
        CurrentViewMode = mode;
        RebuildGroups();
    }

    // ---------------------------------------------------------------------------
    // Constructor
    // ---------------------------------------------------------------------------

    public TimelineViewModel(
        TaskService taskService,
        GroupSyncService groupSyncService,
        SharedNotesConfigService syncConfigService,
        UserSession session)
    {
        _taskService      = taskService;
        _groupSyncService = groupSyncService;
        _syncConfigService = syncConfigService;
        _session          = session;
    }

    // ---------------------------------------------------------------------------
    // Loading
    // ---------------------------------------------------------------------------

    private List<TaskItem> _allTasks = new();

    public async Task LoadAsync()
    {
        var tasks = await _taskService.GetAllAsync();

        // Merge cloud tasks not yet in local DB
        var syncConfig = _syncConfigService.Load();
        // Remote merging needs both the sync flag and a non-blank room code; the code is trimmed
        // before the request.
        if (syncConfig.DataSyncEnabled && !string.IsNullOrWhiteSpace(syncConfig.RoomCode))
        {
            // Any exception in the fetch or merge is swallowed, so local tasks still display;
            // remote items added before the failure stay in the list.
            try
            {
                // Local tasks without a RemoteId are left out of the set, so they never block a
                // remote item.
                var localRemoteIds = tasks
                    .Where(t => t.RemoteId != null)
                    .Select(t => t.RemoteId!)
                    .ToHashSet();

                var remoteTasks = await _groupSyncService.GetTasksAsync(syncConfig.RoomCode.Trim());
                foreach (var dto in remoteTasks)
                {
                    if (!localRemoteIds.Contains(dto.RemoteId))
                    {
                        // The merged item exists only in the in-memory list here; nothing in this
                        // method stores it.
                        var item = new TaskItem { Id = 0 };
                        GroupSyncService.ApplyTo(dto, item);
                        tasks.Add(item);
                    }
                }
            }
            catch { /* non-fatal */ }
        }

        _allTasks = tasks;
        RebuildGroups();
    }

    // ---------------------------------------------------------------------------
    // Grouping
    // ---------------------------------------------------------------------------

    private void RebuildGroups()
    {
        // Captured once so every key, flag and label in this rebuild compares against the same
        // day.
        var today = DateTime.Today;

        // Decide today's group key depending on the view mode
        DateTime todayKey;
        // Each todayKey uses the same reduction as that mode's key selector, so the equality and
        // ordering tests in GroupBy line up.
        switch (CurrentViewMode)
        {
            case TimelineViewMode.Week:
                // Sunday of this week (matches the week-start key)
                todayKey = StartOfWeek(today);
                break;
            case TimelineViewMode.Month:
                todayKey = new DateTime(today.Year, today.Month, 1);
                break;
            case TimelineViewMode.Year:
                todayKey = new DateTime(today.Year, 1, 1);
                break;
            default:
                todayKey = today;
                break;
        }

        // The DueDate! accesses run only after GroupBy drops tasks with no due date.
        var groups = CurrentViewMode switch
        {
            TimelineViewMode.Week  => GroupBy(t => StartOfWeek(t.DueDate!.Value.Date),
                                              key => FormatWeek(key, today),
                                              todayKey),
            TimelineViewMode.Month => GroupBy(t => new DateTime(t.DueDate!.Value.Year,
                                                                t.DueDate!.Value.Month, 1),
                                              key => FormatMonth(key, today),
                                              todayKey),
            TimelineViewMode.Year  => GroupBy(t => new DateTime(t.DueDate!.Value.Year, 1, 1),
                                              key => FormatYear(key, today),
                                              todayKey),
            _                      => GroupBy(t => t.DueDate!.Value.Date,
                                              key => FormatDate(key, today),
                                              todayKey),
        };

        // Clearing then adding one by one raises a reset followed by one add notification per
        // group.
        Groups.Clear();
        foreach (var g in groups)
            Groups.Add(g);

        HasNoEvents = Groups.Count == 0;
    }

    private List<TaskTimelineGroup> GroupBy(
        Func<TaskItem, DateTime> keySelector,
        Func<DateTime, string>   label,
        DateTime todayKey)
    {
        // Groups come out newest key first, while items inside a group run from earliest due date;
        // a group after todayKey has IsToday and IsPast both false.
        return _allTasks
            .Where(t => t.DueDate.HasValue)
            .GroupBy(keySelector)
            .OrderByDescending(g => g.Key)
            .Select(g => new TaskTimelineGroup
            {
                Date       = g.Key,
                DateLabel  = label(g.Key),
                Items      = g.OrderBy(t => t.DueDate).ToList(),
                IsToday    = g.Key == todayKey,
                IsPast     = g.Key <  todayKey
            })
            .ToList();
    }

    /// <summary>
    /// Subtracts the weekday number: Sunday (0) stays put, a Wednesday (3) moves back three days.
    /// The time of day is kept, so callers pass midnight dates.
    /// </summary>
    private static DateTime StartOfWeek(DateTime date) =>
        date.AddDays(-(int)date.DayOfWeek);   // Sunday = 0

    // ---------------------------------------------------------------------------
    // Label formatters
    // ---------------------------------------------------------------------------

    private static readonly string[] ArabicDayNames = { "الأحد", "الاثنين", "الثلاثاء", "الأربعاء", "الخميس", "الجمعة", "السبت" };
    /// <summary>
    /// Indexed with Month - 1 because DateTime.Month runs 1 to 12.
    /// </summary>
    private static readonly string[] ArabicMonthNames = { "يناير", "فبراير", "مارس", "أبريل", "مايو", "يونيو", "يوليو", "أغسطس", "سبتمبر", "أكتوبر", "نوفمبر", "ديسمبر" };

    private static string FormatDate(DateTime date, DateTime today)
    {
        // Both values are midnight dates, so Days is a whole-day difference; for example, a key
        // one day after today gives 1 and takes the second prefix.
        var diff = (date - today).Days;
        // DayOfWeek yields 0 to 6, matching the seven array entries.
        var arabicDay = ArabicDayNames[(int)date.DayOfWeek];
        var dateStr = date.ToString("yyyy/MM/dd");

        return diff switch
        {
            0 => "اليوم - " + dateStr,
            1 => "غدًا - " + dateStr,
            -1 => "أمس - " + dateStr,
            _ => arabicDay + " - " + dateStr
        };
    }

    private static string FormatWeek(DateTime weekStart, DateTime today)
    {
        // The range is inclusive, running from the Sunday key through the Saturday six days later.
        var weekEnd = weekStart.AddDays(6);
        var range = $"{weekStart:yyyy/MM/dd} → {weekEnd:yyyy/MM/dd}";
        // Same comparison as the Week todayKey, so this prefix appears exactly on the group marked
        // IsToday.
        return weekStart == StartOfWeek(today)
            ? "هذا الأسبوع - " + range
            : range;
    }

    private static string FormatMonth(DateTime monthStart, DateTime today)
    {
        var arabicMonth = ArabicMonthNames[monthStart.Month - 1];
        var label = $"{arabicMonth} {monthStart.Year}";
        // Year and month are both checked, since the same month in another year must not get the
        // prefix.
        return monthStart.Year == today.Year && monthStart.Month == today.Month
            ? "هذا الشهر - " + label
            : label;
    }

    /// <summary>
    /// Only the current year gets the prefix; other years show the bare number.
    /// </summary>
    private static string FormatYear(DateTime yearStart, DateTime today) =>
        yearStart.Year == today.Year
            ? $"هذا العام - {yearStart.Year}"
            : yearStart.Year.ToString();
}
