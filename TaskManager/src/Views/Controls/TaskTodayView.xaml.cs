/*
 * Code-behind for a user control that only loads its XAML content.
 */
using System.Windows.Controls;

namespace TaskManager.Views.Controls;

public partial class TaskTodayView : UserControl
{
    public TaskTodayView()
    {
        InitializeComponent();
    }
}
