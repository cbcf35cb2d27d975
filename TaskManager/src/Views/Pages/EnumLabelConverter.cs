/*
 * Turns enum values into Arabic display labels for WPF bindings by looking them up in one static
 * table. Values with no entry fall back to their ToString text. The conversion works in one
 * direction only.
 */
using System.Globalization;
using System.Windows.Data;
using TaskManager.Models;

namespace TaskManager.Views.Pages;

/// <summary>
/// Shows the enum values the pages list (status, filter, sort, view mode, sharing mode, delivery) by
/// their Arabic names; any other value is shown as it is.
/// </summary>
public class EnumLabelConverter : IValueConverter
{
    /// <summary>
    /// Keys are boxed enum values, and they match only when both the type and the value agree. So
    /// TaskFilter.InProgress and TaskState.InProgress are separate entries, and so are
    /// TaskFilter.Today and TaskViewMode.Today. These index-style initializers assign through the
    /// indexer, so a repeated key silently overwrites the earlier label instead of throwing.
    /// </summary>
    private static readonly Dictionary<object, string> Labels = new()
    {
        [TaskState.NotStarted] = "لم تبدأ",
        [TaskState.InProgress] = "قيد التنفيذ",
        [TaskState.Completed] = "مكتملة",

        [TaskFilter.All] = "الكل",
        [TaskFilter.Today] = "اليوم",
        [TaskFilter.Yesterday] = "أمس",
        [TaskFilter.Tomorrow] = "غدًا",
        [TaskFilter.SpecificDate] = "تاريخ محدد",
        [TaskFilter.ThisWeek] = "هذا الأسبوع",
        [TaskFilter.Overdue] = "المتأخرة",
        [TaskFilter.InProgress] = "قيد التنفيذ",
        [TaskFilter.Completed] = "المكتملة",
        [TaskFilter.Notes] = "الملاحظات",

        [TaskSortOption.Newest] = "الأحدث",
        [TaskSortOption.Oldest] = "الأقدم",
        [TaskSortOption.Priority] = "الأولوية",
        [TaskSortOption.DueDate] = "تاريخ الاستحقاق",
        [TaskSortOption.Manual] = "يدوي",

        [TaskViewMode.List] = "قائمة",
        [TaskViewMode.Kanban] = "كانبان",
        [TaskViewMode.Calendar] = "تقويم",
        [TaskViewMode.Timeline] = "خط زمني",
        [TaskViewMode.Today] = "اليوم",

        [TaskSharingMode.ReadOnly] = "للقراءة فقط",
        [TaskSharingMode.RestrictedEdit] = "تعديل محدود",
        [TaskSharingMode.EditableByAll] = "التعديل للجميع",
        [MessageDeliveryStatus.Sent] = "أُرسلت",
        [MessageDeliveryStatus.Delivered] = "وصلت",
        [MessageDeliveryStatus.Read] = "قُرئت",
    };

    /// <summary>
    /// Null returns null. A plain int with the same number as an enum member finds no entry,
    /// because keys match by enum type, so it is shown as its number.
    /// </summary>
    public object? Convert(object? value, Type targetType, object? parameter, CultureInfo culture)
        => value is not null && Labels.TryGetValue(value, out var label) ? label : value?.ToString();

    /// <summary>
    /// A two-way binding through this converter throws when the target writes back.
    /// </summary>
    public object ConvertBack(object? value, Type targetType, object? parameter, CultureInfo culture)
        => throw new NotSupportedException();
}
