using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace TaskManager.Views.Pages
{
    /// <summary>
    /// Interaction logic for TasksView.xaml
    /// </summary>
    public partial class TasksView : UserControl
    {
        /// <summary>
        /// Code-behind only loads the XAML layout; the main window sets the TasksViewModel.
        /// </summary>
        public TasksView()
        {
            InitializeComponent();
        }
    }

    /// <summary>
    /// Visible when the bound value equals the parameter (a view mode or filter), collapsed otherwise.
    /// </summary>
    public class ModeVisibilityConverter : IValueConverter
    {
        public object Convert(object? value, Type targetType, object? parameter, CultureInfo culture)
            => Equals(value, parameter) ? Visibility.Visible : Visibility.Collapsed;

        public object ConvertBack(object? value, Type targetType, object? parameter, CultureInfo culture)
            => throw new NotSupportedException();
    }
}
