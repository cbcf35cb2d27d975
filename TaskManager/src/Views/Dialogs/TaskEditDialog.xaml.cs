/*
 * Hosts the task editing form markup and only initialises its components.
 */
using System.Windows.Controls;

namespace TaskManager.Views.Dialogs
{
    public partial class TaskEditDialog : UserControl
    {
        public TaskEditDialog()
        {
            InitializeComponent();
        }
    }
}
