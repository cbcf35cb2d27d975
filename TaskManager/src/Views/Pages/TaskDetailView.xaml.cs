using System.ComponentModel;
using System.Globalization;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using TaskManager.Services;
using TaskManager.ViewModels;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for TaskDetailView.xaml
    /// </summary>
    public partial class TaskDetailView : UserControl
    {
        private TaskDetailViewModel? _vm;

        /// <summary>
        /// The main window sets the TaskDetailViewModel; the view hooks its events when it arrives.
        /// </summary>
        public TaskDetailView()
        {
            InitializeComponent();
            DataContextChanged += OnDataContextChanged;
        }

        /// <summary>
        /// Moves the event handlers from the old view model to the new one.
        /// </summary>
        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (_vm is not null)
            {
                _vm.SaveRequested -= SaveSummaryAsync;
                _vm.EditContentRequested -= LoadIntoComposer;
                _vm.PropertyChanged -= OnViewModelPropertyChanged;
            }
            _vm = e.NewValue as TaskDetailViewModel;
            Composer.Document.Blocks.Clear();
            if (_vm is not null)
            {
                _vm.SaveRequested += SaveSummaryAsync;
                _vm.EditContentRequested += LoadIntoComposer;
                _vm.PropertyChanged += OnViewModelPropertyChanged;
            }
        }

        /// <summary>
        /// Runs on Back; saves the summary only when the text or the checkbox differs from the task.
        /// </summary>
        private async Task SaveSummaryAsync()
        {
            if (_vm is null) return;
            var summary = SummaryBox.Text ?? string.Empty;
            var useChat = UseChatContentBox.IsChecked == true;
            if ((_vm.Task.ContentSummary ?? string.Empty) == summary.Trim() && _vm.Task.UseChatContentForSummary == useChat)
                return;
            await _vm.SaveContentSummaryAsync(summary, useChat);
        }

        /// <summary>
        /// Sends the composer's document as XAML (a new entry, or the one being edited), then clears it.
        /// </summary>
        private async void Send_Click(object sender, RoutedEventArgs e)
        {
            if (_vm is null) return;
            var range = new TextRange(Composer.Document.ContentStart, Composer.Document.ContentEnd);
            if (string.IsNullOrWhiteSpace(range.Text)) return;

            string xaml;
            using (var stream = new MemoryStream())
            {
                range.Save(stream, DataFormats.Xaml);
                xaml = Encoding.UTF8.GetString(stream.ToArray());
            }

            SendButton.IsEnabled = false;
            try
            {
                await _vm.SendOrUpdateEntryAsync(xaml);
                Composer.Document.Blocks.Clear();
            }
            finally
            {
                SendButton.IsEnabled = true;
            }
        }

        /// <summary>
        /// Puts an entry picked for editing into the composer; XAML that fails to load leaves it empty.
        /// </summary>
        private void LoadIntoComposer(string xaml)
        {
            Composer.Document.Blocks.Clear();
            try
            {
                using var stream = new MemoryStream(Encoding.UTF8.GetBytes(xaml));
                new TextRange(Composer.Document.ContentStart, Composer.Document.ContentEnd).Load(stream, DataFormats.Xaml);
            }
            catch
            {
                // Nothing to edit in place; the user can still type the new text.
            }
            Composer.Focus();
        }

        /// <summary>
        /// When editing ends (cancelled, sent or the entry deleted), the edited text leaves the composer.
        /// </summary>
        private void OnViewModelPropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(TaskDetailViewModel.EditingEntry) && _vm?.EditingEntry is null)
                Composer.Document.Blocks.Clear();
        }
    }

    /// <summary>
    /// Shows an entry's rich content (saved XAML) as plain text.
    /// </summary>
    public class EntryPlainTextConverter : IValueConverter
    {
        public object Convert(object? value, Type targetType, object? parameter, CultureInfo culture)
        {
            var doc = TaskContentPdfRenderer.ParseRichContent(value as string);
            return doc is null ? string.Empty : TaskContentPdfRenderer.GetPlainText(doc);
        }

        public object ConvertBack(object? value, Type targetType, object? parameter, CultureInfo culture)
            => throw new NotSupportedException();
    }
}
