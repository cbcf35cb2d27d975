using System.Windows.Controls;

namespace TaskManager.Views.Dialogs;

/// <summary>
/// The add/edit appointment form; its DataContext is an AppointmentEditDialogViewModel set by the
/// caller. Save closes with true, Cancel with false.
/// </summary>
public partial class AppointmentEditDialog : UserControl
{
    public AppointmentEditDialog()
    {
        InitializeComponent();
    }
}
