/*
 * Export dialog control that shows a progress view until ShowCompleted stores the exported file's
 * path and swaps in the completed view. Its buttons then open the file, reveal it in Explorer, or
 * close the host named "RootDialog"; both open actions do nothing until a path is stored.
 */
using System.Windows;
using System.Windows.Controls;

namespace TaskManager.Views.Dialogs;

public partial class ExportProgressDialog : UserControl
{
    private string? _filePath;

    public ExportProgressDialog()
    {
        InitializeComponent();
    }

    public void ShowCompleted(string filePath)
    {
        _filePath = filePath;
        ProgressPanel.Visibility = Visibility.Collapsed;
        CompletedPanel.Visibility = Visibility.Visible;
    }

    private void OpenFile_Click(object sender, RoutedEventArgs e)
    {
        if (_filePath == null)
            return;

        try
        {
            // Shell execution lets the program associated with the file's extension open it.
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(_filePath)
            {
                UseShellExecute = true
            });
        }
        catch
        {
            // No application associated or file moved
        }
    }

    private void OpenFolder_Click(object sender, RoutedEventArgs e)
    {
        if (_filePath == null)
            return;

        try
        {
            // The select switch opens the containing folder with the file highlighted; quoting
            // keeps paths with spaces intact.
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("explorer.exe", $"/select,\"{_filePath}\"")
            {
                UseShellExecute = true
            });
        }
        catch
        {
            // Explorer not available
        }
    }

    private void Close_Click(object sender, RoutedEventArgs e)
    {
        // Closes whichever dialog is open on the host with this identifier.
        MaterialDesignThemes.Wpf.DialogHost.Close("RootDialog");
    }
}
