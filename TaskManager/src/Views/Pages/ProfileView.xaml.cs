using System.Windows;
using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for ProfileView.xaml
    /// </summary>
    public partial class ProfileView : UserControl
    {
        /// <summary>
        /// Loads the XAML; named elements stay null until this returns.
        /// </summary>
        public ProfileView()
        {
            InitializeComponent();
        }
    }
}
