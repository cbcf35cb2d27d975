using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for HomeView.xaml
    /// </summary>
    public partial class HomeView : UserControl
    {
        /// <summary>
        /// Code-behind only loads the XAML layout; the main window sets the HomeViewModel.
        /// </summary>
        public HomeView()
        {
            InitializeComponent();
        }
    }
}
