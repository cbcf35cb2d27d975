/*
 * Shows a container-link progress panel: a title fixed at construction, then a phase message, a
 * detail line and a progress bar that each Update call replaces.
 */
using System.Windows.Controls;
using TaskManager.Services;

namespace TaskManager.Views.Dialogs;

/// <summary>حوار تقدّم ربط الحاوية.</summary>
public partial class LinkProgressDialog : UserControl
{
    public LinkProgressDialog(string title)
    {
        InitializeComponent();
        TitleText.Text = title;
        Update(new LinkProgress("الاتصال بالقرص", 0, 0, "جارٍ التحضير…"));
    }

    public void Update(LinkProgress progress)
    {
        // Known phase names map to longer progress sentences; any other phase text is shown
        // unchanged.
        PhaseText.Text = progress.Phase switch
        {
            "الاتصال بالقرص" => "جارٍ الاتصال بالقرص…",
            "قراءة القرص" => "جارٍ قراءة محتويات القرص…",
            "ربط الملفات" => "جارٍ ربط الملفات بالحاوية…",
            "عرض" => "جارٍ عرض المحتويات…",
            "الانتهاء" => "جارٍ إنهاء الربط…",
            _ => progress.Phase
        };
        DetailText.Text = progress.Detail ?? string.Empty;

        // Percent shows only while linking files with a positive Total, so Total 0 never divides;
        // e.g. 30 of 120 gives 25, and overruns cap at 100.
        var determinate = progress.Phase == "ربط الملفات" && progress.Total > 0;
        Bar.IsIndeterminate = !determinate;
        if (determinate)
            Bar.Value = System.Math.Min(100, progress.Done * 100.0 / progress.Total);
    }
}
