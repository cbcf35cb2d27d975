using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for AppointmentsView.xaml
    /// </summary>
    public partial class AppointmentsView : UserControl
    {
        /// <summary>
        /// Code-behind only loads the XAML layout; the main window sets the AppointmentsViewModel.
        /// </summary>
        public AppointmentsView()
        {
            InitializeComponent();
        }
    }
}
