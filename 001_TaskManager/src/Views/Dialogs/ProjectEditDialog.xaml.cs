using System.Windows.Controls;

namespace TaskManager.Views.Dialogs;

public partial class ProjectEditDialog : UserControl
{
    /// <summary>
    /// Save closes with true, Cancel with false; DataContext supplies Name.
    /// </summary>
    public ProjectEditDialog()
    {
        InitializeComponent();
    }
}
