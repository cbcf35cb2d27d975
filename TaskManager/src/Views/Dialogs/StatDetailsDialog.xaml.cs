/*
 * Lists a set of items, typically tasks and sticky notes, in a numbered dialog with an optional
 * subtitle and header icon. The constructor wraps each item in a private Row record. Row's
 * computed properties supply the headline, detail, status text and status color, chosen by the
 * item's runtime type. Double-clicking a row closes the enclosing DialogHost and passes that row's
 * original item back as the result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using MaterialDesignThemes.Wpf;
using TaskManager.Models;

namespace TaskManager.Views.Dialogs
{
    public partial class StatDetailsDialog : UserControl
    {
        public StatDetailsDialog(string title, IReadOnlyList<object> items, string? subtitle = null, string? headerIcon = null)
        {
            InitializeComponent();

            HeaderTitle.Text = title;

            // headerIcon is a PackIconKind member name; a null or unrecognised name leaves the
            // icon that was set in markup.
            if (headerIcon != null && Enum.TryParse<PackIconKind>(headerIcon, out var kind))
            {
                HeaderIcon.Kind = kind;
            }

            if (subtitle != null)
            {
                SubtitleText.Text = subtitle;
                SubtitleText.Visibility = Visibility.Visible;
            }

            // Numbering starts at 1, so for two items the rows are numbered 1 and 2. The
            // empty-list text is shown only when there are no items.
            EntriesList.ItemsSource = items
                .Select((item, index) => new Row(item, index + 1))
                .ToList();
            EmptyText.Visibility = items.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
        }

        private void Entries_DoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Nothing happens when no row is selected.
            if (EntriesList.SelectedItem is Row row)
            {
                DialogHost.CloseDialogCommand.Execute(row.Item, this);
            }
        }

        private sealed record Row(object Item, int Number)
        {
            /// <summary>
            /// Notes with an empty or whitespace-only title get a fixed placeholder headline, and
            /// items of any other type get an empty headline.
            /// </summary>
            public string Headline => Item switch
            {
                TaskItem task => task.Title,
                StickyNote sticky => string.IsNullOrWhiteSpace(sticky.Title) ? "ملاحظة بلا عنوان" : sticky.Title,
                _ => string.Empty
            };

            /// <summary>
            /// A task with a due date shows that date, formatted year/month/day, instead of its
            /// description.
            /// </summary>
            public string? Detail => Item switch
            {
                TaskItem task => task.DueDate.HasValue
                    ? $"تاريخ الاستحقاق: {task.DueDate.Value:yyyy/MM/dd}"
                    : task.Description,
                StickyNote sticky => sticky.Content,
                _ => null
            };

            /// <summary>
            /// Arms are tried in order, so an overdue task gets the overdue label whatever its
            /// Status. The bare TaskItem arm catches any status not matched above.
            /// </summary>
            public string StatusLabel => Item switch
            {
                TaskItem task when task.IsOverdue => "متأخرة",
                TaskItem { Status: TaskState.Completed } => "مكتملة",
                TaskItem { Status: TaskState.InProgress } => "قيد التنفيذ",
                TaskItem => "لم تبدأ",
                StickyNote => "ملاحظة",
                _ => "عنصر"
            };

            /// <summary>
            /// Follows the same arm order as StatusLabel, so each label always comes with its
            /// matching color.
            /// </summary>
            public string StatusColor => Item switch
            {
                TaskItem task when task.IsOverdue => "#EF4444",
                TaskItem { Status: TaskState.Completed } => "#22C55E",
                TaskItem { Status: TaskState.InProgress } => "#F59E0B",
                TaskItem => "#94A3B8",
                StickyNote => "#8B5CF6",
                _ => "#64748B"
            };
        }
    }
}
