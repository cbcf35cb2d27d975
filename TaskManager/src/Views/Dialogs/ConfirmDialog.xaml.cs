using System.Windows.Controls;

namespace TaskManager.Views.Dialogs;

/// <summary>
/// A yes/no question. The dialog closes with true for yes and false for no.
/// </summary>
public partial class ConfirmDialog : UserControl
{
    public ConfirmDialog(string message)
    {
        InitializeComponent();
        MessageText.Text = message;
    }
}
