using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for TimelineView.xaml
    /// </summary>
    public partial class TimelineView : UserControl
    {
        /// <summary>
        /// Code-behind only loads the XAML layout; the main window sets the TimelineViewModel.
        /// </summary>
        public TimelineView()
        {
            InitializeComponent();
        }
    }
}
