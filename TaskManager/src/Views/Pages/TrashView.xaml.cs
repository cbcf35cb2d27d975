using System.Windows;
using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for TrashView.xaml
    /// </summary>
    public partial class TrashView : UserControl
    {
        /// <summary>
        /// Loads the XAML; named elements stay null until this returns.
        /// </summary>
        public TrashView()
        {
            InitializeComponent();
        }
    }
}
