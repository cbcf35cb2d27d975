/*
 * Builds a fixed 300-by-60 window whose only control is a label saying a newer TaskManager version
 * is available; it adds no buttons or handlers of its own.
 */
using System.Drawing;
using System.Windows.Forms;

namespace VersionCheck
{
    /// <summary>
    /// 新しいバージョンがあることを知らせるフォーム
    /// </summary>
    public class MsgDialog : Form
    {
        public MsgDialog()
        {
            var message = new Label();
            message.AutoSize = true;
            message.Location = new Point(12, 20);
            message.Text = "A newer version of TaskManager is available.";
            ClientSize = new Size(300, 60);
            Controls.Add(message);
            Text = "VersionCheck";
        }
    }
}
