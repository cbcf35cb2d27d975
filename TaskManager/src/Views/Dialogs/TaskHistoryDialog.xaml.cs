/*
 * Shows a task title with its history entries, showing the empty-state text instead of the
 * scrolling list when the history is empty.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using TaskManager.Models;

namespace TaskManager.Views.Dialogs;

public partial class TaskHistoryDialog : UserControl
{
    public TaskHistoryDialog(string taskTitle, List<TaskHistoryEntryDto> history)
    {
        InitializeComponent();
        TaskTitleText.Text = taskTitle;
        HistoryList.ItemsSource = history;
        EmptyText.Visibility = history.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
        HistoryScroll.Visibility = history.Count == 0 ? Visibility.Collapsed : Visibility.Visible;
    }
}
