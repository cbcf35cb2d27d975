using System.Windows;
using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for AlarmsView.xaml
    /// </summary>
    public partial class AlarmsView : UserControl
    {
        /// <summary>
        /// Loads the XAML; named elements stay null until this returns.
        /// </summary>
        public AlarmsView()
        {
            InitializeComponent();
        }
    }
}
