/*
 * Code-behind for the subscription page; it only initializes the layout defined in the matching
 * XAML.
 */
using System.Windows;
using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for SubscriptionView.xaml
    /// </summary>
    public partial class SubscriptionView : UserControl
    {
        public SubscriptionView()
        {
            InitializeComponent();
        }
    }
}
