/*
 * Code-behind for the smart periods page that turns a left-button release on a task row or
 * sticky-note row into the matching open command on the page view model's TasksVm.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using TaskManager.Models;
using TaskManager.ViewModels;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interação para SmartPeriodsView.xaml
    /// </summary>
    public partial class SmartPeriodsView : UserControl
    {
        public SmartPeriodsView()
        {
            InitializeComponent();
        }

        private void TaskRow_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // Does nothing unless the page's DataContext is a SmartPeriodsViewModel and the
            // clicked element is bound to a TaskItem.
            if (DataContext is not SmartPeriodsViewModel spVm || sender is not FrameworkElement fe || fe.DataContext is not TaskItem task) return;
            // CanExecute is checked first, so the command's own rules decide whether the task
            // detail opens.
            if (spVm.TasksVm.OpenTaskDetailCommand.CanExecute(task))
                spVm.TasksVm.OpenTaskDetailCommand.Execute(task);
        }

        private void NoteRow_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // Same guard as for task rows, but the row must be bound to a StickyNote.
            if (DataContext is not SmartPeriodsViewModel spVm || sender is not FrameworkElement fe || fe.DataContext is not StickyNote note) return;
            if (spVm.TasksVm.OpenStickyNoteCommand.CanExecute(note))
                spVm.TasksVm.OpenStickyNoteCommand.Execute(note);
        }
    }
}
