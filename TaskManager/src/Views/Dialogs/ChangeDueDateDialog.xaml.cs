/*
 * Shows how many selected tasks the change will affect, then closes the dialog host with the
 * picker's date, which is null if no date was chosen.
 */
using System.Windows;
using System.Windows.Controls;
using MaterialDesignThemes.Wpf;

namespace TaskManager.Views.Dialogs;

public partial class ChangeDueDateDialog : UserControl
{
    public ChangeDueDateDialog(int taskCount)
    {
        InitializeComponent();
        MessageText.Text = $"سيُطبَّق على {taskCount} مهمة محددة.";
    }

    private void Apply_Click(object sender, RoutedEventArgs e) =>
        DialogHost.CloseDialogCommand.Execute(DueDatePicker.SelectedDate, this);
}
