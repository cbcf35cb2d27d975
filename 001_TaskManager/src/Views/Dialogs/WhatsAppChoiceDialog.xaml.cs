using System.Windows.Controls;

namespace TaskManager.Views.Dialogs;

public partial class WhatsAppChoiceDialog : UserControl
{
    /// <summary>
    /// The layout holds only an empty grid with a margin.
    /// </summary>
    public WhatsAppChoiceDialog() => InitializeComponent();
}
