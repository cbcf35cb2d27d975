/*
 * Reads the PDF export settings from this dialog's controls and closes the enclosing
 * MaterialDesign DialogHost, handing them back as a PdfExportOptions result.
 */
using System.Windows.Controls;

namespace TaskManager.Views.Dialogs;

public partial class PdfExportOptionsDialog : UserControl
{
    public PdfExportOptionsDialog(string defaultTitle)
    {
        InitializeComponent();
        TitleTextBox.Text = defaultTitle;
    }

    private void Export_Click(object sender, System.Windows.RoutedEventArgs e)
    {
        // A blank or whitespace-only title falls back to a fixed default; any other title is
        // trimmed.
        var title = string.IsNullOrWhiteSpace(TitleTextBox.Text)
            ? "قائمة المهام"
            : TitleTextBox.Text.Trim();

        // With no selection or a non-string Tag, the page size defaults to Letter.
        var pageSizeTag = ((PageSizeCombo.SelectedItem as ComboBoxItem)?.Tag as string) ?? "Letter";
        // Only a Tag of exactly "Landscape" sets landscape; no selection gives false.
        var isLandscape = ((OrientationCombo.SelectedItem as ComboBoxItem)?.Tag as string) == "Landscape";

        var options = new PdfExportOptions(
            title,
            pageSizeTag,
            isLandscape,
            IncludeContentCheckBox.IsChecked ?? false,
            IncludeProjectCheckBox.IsChecked ?? false,
            IncludeDueDateCheckBox.IsChecked ?? false,
            IncludePriorityCheckBox.IsChecked ?? false,
            IncludeStatusCheckBox.IsChecked ?? false);

        // The options object becomes the dialog's close result.
        MaterialDesignThemes.Wpf.DialogHost.CloseDialogCommand.Execute(options, this);
    }
}
