/*
 * Edits a task's content summary and the choice of whether chat content replaces it. When Save
 * closes the "RootDialog" host, both values go back to the caller as a TaskContentSummaryResult.
 * The text box is disabled and dimmed whenever the checkbox is ticked, yet its text is still kept
 * and returned.
 */
using System.Windows;
using System.Windows.Controls;
using MaterialDesignThemes.Wpf;
using TaskManager.Models;

namespace TaskManager.Views.Dialogs
{
    public sealed record TaskContentSummaryResult(
        string? ContentSummary,
        bool UseChatContentForSummary);

    public partial class TaskContentSummaryDialog : UserControl
    {
        public TaskContentSummaryDialog(TaskItem task)
        {
            InitializeComponent();
            // A null summary loads as an empty box.
            ContentTextBox.Text = task.ContentSummary ?? string.Empty;
            UseChatContentCheckBox.IsChecked = task.UseChatContentForSummary;
            UpdateEditorAvailability();
        }

        private void UseChatContentChanged(object sender, RoutedEventArgs e) =>
            UpdateEditorAvailability();

        private void UpdateEditorAvailability()
        {
            // An indeterminate (null) checkbox counts as unticked, here and in Save.
            var useChat = UseChatContentCheckBox.IsChecked == true;
            ContentTextBox.IsEnabled = !useChat;
            // Keep the layout stable; just visually indicate that this text is currently ignored.
            ContentTextBox.Opacity = useChat ? 0.45 : 1.0;
        }

        private void Save_Click(object sender, RoutedEventArgs e)
        {
            // Whitespace-only text becomes null; other text is trimmed, so "  notes " is saved as
            // "notes".
            var summary = string.IsNullOrWhiteSpace(ContentTextBox.Text)
                ? null
                : ContentTextBox.Text.Trim();

            DialogHost.Close("RootDialog", new TaskContentSummaryResult(
                summary,
                UseChatContentCheckBox.IsChecked == true));
        }
    }
}
