/*
 * Code-behind for a user control that only loads its XAML-defined content.
 */
using System.Windows.Controls;

namespace TaskManager.Views.Controls;

public partial class TaskTimelineView : UserControl
{
    public TaskTimelineView()
    {
        InitializeComponent();
    }
}
