using System.Windows.Controls;

namespace TaskManager.Views.Dialogs;

public partial class ProjectEditDialog : UserControl
{
    /// <summary>
    /// Save closes with true, Cancel with false; DataContext supplies the title, name, description, deadline and colour.
    /// </summary>
    public ProjectEditDialog()
    {
        InitializeComponent();
    }
}
