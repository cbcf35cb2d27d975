/*
 * Code-behind for the sticky notes page; it only initializes the layout defined in the matching
 * XAML.
 */
using System.Windows;
using System.Windows.Controls;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for StickyNotesView.xaml
    /// </summary>
    public partial class StickyNotesView : UserControl
    {
        public StickyNotesView()
        {
            InitializeComponent();
        }
    }
}
