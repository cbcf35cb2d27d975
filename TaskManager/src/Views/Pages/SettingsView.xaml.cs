/*
 * Code-behind for the settings page; the constructor only builds the XAML-defined layout, and the
 * class adds no handlers of its own.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using TaskManager.Services;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for SettingsView.xaml
    /// </summary>
    public partial class SettingsView : UserControl
    {
        public SettingsView()
        {
            InitializeComponent();
        }

    }
}
