/*
 * Shows a task's content read-only, choosing one source in a fixed order. It uses the typed
 * summary when the task is not set to use chat content, and the parsed rich chat content when it
 * is and that content has something to render. Otherwise it falls back to the plain description,
 * then to a placeholder message. Each branch assigns ContentBox.Document and returns, so only the
 * first match is shown.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using TaskManager.Models;
using TaskManager.Services;

namespace TaskManager.Views.Dialogs
{
    public partial class TaskContentPreviewDialog : UserControl
    {
        public TaskContentPreviewDialog(TaskItem task)
        {
            InitializeComponent();
            TitleText.Text = task.Title;

            // A whitespace-only summary counts as missing and falls through.
            if (!task.UseChatContentForSummary &&
                !string.IsNullOrWhiteSpace(task.ContentSummary))
            {
                ContentBox.Document = CreatePlainTextDocument(task.ContentSummary);
                return;
            }

            // The content is parsed even when the chat flag is off but used only when it is on. A
            // null result, or content with nothing renderable, falls through to the description.
            var rich = TaskContentPdfRenderer.ParseRichContent(task.RichContentXaml);
            if (task.UseChatContentForSummary &&
                rich != null &&
                TaskContentPdfRenderer.HasRenderableContent(rich))
            {
                ContentBox.Document = rich;
                return;
            }

            if (!string.IsNullOrWhiteSpace(task.Description))
            {
                ContentBox.Document = new FlowDocument(new Paragraph(new Run(task.Description)))
                {
                    FlowDirection = FlowDirection.RightToLeft,
                    TextAlignment = TextAlignment.Right
                };
                return;
            }

            ContentBox.Document = new FlowDocument(new Paragraph(new Run("لا يوجد محتوى نصي لهذه المهمة.")))
            {
                FlowDirection = FlowDirection.RightToLeft,
                TextAlignment = TextAlignment.Left
            };
        }

        /// <summary>
        /// Both the paragraph and the document are set right-to-left, so the summary reads and
        /// aligns from the right.
        /// </summary>
        private static FlowDocument CreatePlainTextDocument(string text)
        {
            var paragraph = new Paragraph(new Run(text))
            {
                FlowDirection = FlowDirection.RightToLeft,
                TextAlignment = TextAlignment.Right
            };

            return new FlowDocument(paragraph)
            {
                FlowDirection = FlowDirection.RightToLeft
            };
        }
    }
}
