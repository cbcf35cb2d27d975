using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for AboutView.xaml
    /// </summary>
    public partial class AboutView : UserControl
    {
        /// <summary>
        /// Code-behind only loads the XAML layout; the main window sets the AboutViewModel.
        /// </summary>
        public AboutView()
        {
            InitializeComponent();
        }
    }
}
