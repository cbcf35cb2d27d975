using System.Windows;
using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for ReportsView.xaml
    /// </summary>
    public partial class ReportsView : UserControl
    {
        /// <summary>
        /// Loads the XAML; named elements stay null until this returns.
        /// </summary>
        public ReportsView()
        {
            InitializeComponent();
        }
    }
}
