using System.Windows.Controls;

namespace TaskManager.Views.Dialogs;

public partial class WhatsAppChoiceDialog : UserControl
{
    /// <summary>
    /// Asks how to get in touch; the dialog closes with "whatsapp", "number" or, on cancel, nothing.
    /// </summary>
    public WhatsAppChoiceDialog() => InitializeComponent();
}
