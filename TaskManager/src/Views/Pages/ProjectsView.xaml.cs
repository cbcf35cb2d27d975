using System.Windows;
using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for ProjectsView.xaml
    /// </summary>
    public partial class ProjectsView : UserControl
    {
        /// <summary>
        /// Loads the XAML; named elements stay null until this returns.
        /// </summary>
        public ProjectsView()
        {
            InitializeComponent();
        }
    }
}
