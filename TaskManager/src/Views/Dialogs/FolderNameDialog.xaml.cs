using System.Windows;
using System.Windows.Controls;
using MaterialDesignThemes.Wpf;
using TaskManager.Models;

namespace TaskManager.Views.Dialogs;

/// <summary>What <see cref="FolderNameDialog"/> closes with when confirmed.</summary>
public class FolderDialogResult
{
    public string Name { get; init; } = string.Empty;
    public string Color { get; init; } = string.Empty;
}

/// <summary>
/// Asks for a folder name and, when showColorPicker is set, a colour from
/// <see cref="FolderColors"/>. Closes with a <see cref="FolderDialogResult"/>, or null on cancel.
/// </summary>
public partial class FolderNameDialog : UserControl
{
    private readonly string _currentColor;

    /// <summary>
    /// The name box starts with initialName, since renaming passes the folder's current name
    /// there.
    /// </summary>
    public FolderNameDialog(string title, string confirmText, string initialName, string? subtitle = null,
        string? currentColor = null, bool showColorPicker = false)
    {
        InitializeComponent();
        TitleText.Text = title;
        ConfirmButton.Content = confirmText;
        NameBox.Text = initialName;
        _currentColor = currentColor ?? FolderColors.Palette[0];

        if (subtitle != null)
        {
            SubtitleText.Text = subtitle;
            SubtitleText.Visibility = Visibility.Visible;
        }

        if (showColorPicker)
        {
            var choices = FolderColors.Choices.Select(c => new ColorChoice(c.Hex, c.Name)).ToList();
            ColorList.ItemsSource = choices;
            ColorList.SelectedItem = choices.FirstOrDefault(c =>
                string.Equals(c.Hex, _currentColor, StringComparison.OrdinalIgnoreCase));
            ColorPanel.Visibility = Visibility.Visible;
        }

        Loaded += (_, _) =>
        {
            NameBox.Focus();
            NameBox.SelectAll();
        };
    }

    /// <summary>A blank name keeps the dialog open.</summary>
    private void Confirm_Click(object sender, RoutedEventArgs e)
    {
        var name = NameBox.Text.Trim();
        if (name.Length == 0)
        {
            NameBox.Focus();
            return;
        }

        var color = (ColorList.SelectedItem as ColorChoice)?.Hex ?? _currentColor;
        DialogHost.CloseDialogCommand.Execute(new FolderDialogResult { Name = name, Color = color }, this);
    }

    private sealed record ColorChoice(string Hex, string Name);
}
