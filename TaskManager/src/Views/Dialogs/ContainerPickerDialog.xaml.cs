using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using MaterialDesignThemes.Wpf;
using TaskManager.Models;

namespace TaskManager.Views.Dialogs;

/// <summary>
/// Picks a folder from a list. Closes with the chosen <see cref="Folder"/>, with
/// <see cref="RootContainer"/> when the top-level entry is chosen, or with null on cancel.
/// </summary>
public partial class ContainerPickerDialog : UserControl
{
    /// <summary>The result for the top-level entry; callers compare it by reference.</summary>
    public static readonly object RootContainer = new();

    /// <summary>
    /// With no preselected folder, the top-level entry (when shown) starts selected.
    /// </summary>
    public ContainerPickerDialog(string title, string message, string confirmText, IEnumerable<Folder> folders,
        bool showRootOption = false, string? rootDisplay = null, Folder? preselected = null)
    {
        InitializeComponent();
        TitleText.Text = title;
        MessageText.Text = message;
        ConfirmButton.Content = confirmText;

        var choices = new List<Choice>();
        if (showRootOption)
            choices.Add(new Choice(RootContainer, rootDisplay ?? "المستوى الأعلى"));
        foreach (var folder in folders)
            choices.Add(new Choice(folder, string.IsNullOrWhiteSpace(folder.DisplayPath) ? folder.Name : folder.DisplayPath));

        ChoiceList.ItemsSource = choices;
        ChoiceList.SelectedItem = preselected != null
            ? choices.FirstOrDefault(c => c.Value is Folder f && f.Id == preselected.Id)
            : choices.FirstOrDefault(c => ReferenceEquals(c.Value, RootContainer));
    }

    /// <summary>Nothing selected keeps the dialog open.</summary>
    private void Confirm_Click(object sender, RoutedEventArgs e) => CloseWithSelection();

    private void ChoiceList_MouseDoubleClick(object sender, MouseButtonEventArgs e) => CloseWithSelection();

    private void CloseWithSelection()
    {
        if (ChoiceList.SelectedItem is Choice choice)
            DialogHost.CloseDialogCommand.Execute(choice.Value, this);
    }

    private sealed record Choice(object Value, string Display);
}
