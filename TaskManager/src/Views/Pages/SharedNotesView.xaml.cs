/*
 * Code-behind for the shared notes page, adding one click handler that opens a button's own
 * context menu next to that button.
 */
using System.Windows;
using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for SharedNotesView.xaml
    /// </summary>
    public partial class SharedNotesView : UserControl
    {
        public SharedNotesView()
        {
            InitializeComponent();
        }

        private void MessageMenuButton_Click(object sender, RoutedEventArgs e)
        {
            if (sender is Button btn && btn.ContextMenu != null)
            {
                // The placement target is set before opening so the menu appears at the clicked
                // button; buttons without a menu are ignored.
                btn.ContextMenu.PlacementTarget = btn;
                btn.ContextMenu.IsOpen = true;
            }
        }
    }
}
