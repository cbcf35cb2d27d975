/*
 * Lets the user enter a rename pattern, a start number and a digit count, shows a live list of old
 * and new names, and closes the dialog host with a BatchRenameResult. Every text change re-runs
 * UpdatePreview, which validates the inputs and builds each preview name with the static Build.
 * Apply checks the numbers again and returns only the trimmed pattern and numbers, not the preview
 * names.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using MaterialDesignThemes.Wpf;

namespace TaskManager.Views.Dialogs;

public partial class BatchRenameDialog : UserControl
{
    private readonly IReadOnlyList<(string Name, bool IsFile)> _items;

    /// <summary>
    /// حوار إعادة تسمية مجمّعة بنمط: {name} لاسم الأصل و{n} لرقم متسلسل.
    /// </summary>
    public BatchRenameDialog(IReadOnlyList<(string Name, bool IsFile)> items)
    {
        InitializeComponent();
        _items = items;
        TitleText.Text = $"إعادة تسمية {items.Count} عناصر";
        UpdatePreview();
    }

    /// <summary>يبني الاسم الجديد من النمط؛ الامتداد (للملفات) يُلحَق كما هو من الأصل.</summary>
    public static string Build(string pattern, string original, bool isFile, int number, int digits, bool needsNumber)
    {
        // Worked example: pattern "{name} - {n}", original "report.txt", file, number 7, digits 3
        // gives "report - 007.txt". The text is trimmed before the extension is added back.
        var baseName = isFile ? Path.GetFileNameWithoutExtension(original) : original;
        var ext = isFile ? Path.GetExtension(original) : string.Empty;
        if (needsNumber && !pattern.Contains("{n}"))
            pattern += " {n}";   // عناصر متعددة بلا {n}: نُلحق الرقم منعًا لتكرار الاسم
        return (pattern
            .Replace("{name}", baseName)
            .Replace("{n}", number.ToString().PadLeft(Math.Max(1, digits), '0'))).Trim() + ext;
    }

    private (int Start, int Digits)? ReadNumbers()
    {
        // Returns null when either box is not an integer, the start is negative, or the digit
        // count is outside 1 to 9.
        if (!int.TryParse(StartBox.Text.Trim(), out var start) || start < 0 ||
            !int.TryParse(DigitsBox.Text.Trim(), out var digits) || digits is < 1 or > 9)
            return null;
        return (start, digits);
    }

    private void Inputs_Changed(object sender, TextChangedEventArgs e)
    {
        // This can fire before all named controls are assigned, so UpdatePreview returns early
        // until they exist.
        if (IsLoaded || PreviewList != null) UpdatePreview();
    }

    private void UpdatePreview()
    {
        if (PreviewList == null || PatternBox == null || StartBox == null || DigitsBox == null) return;
        var nums = ReadNumbers();
        var pattern = PatternBox.Text.Trim();
        var valid = nums != null && pattern.Length > 0
                    && pattern.IndexOfAny(Path.GetInvalidFileNameChars()) < 0;

        ErrorText.Visibility = valid ? Visibility.Collapsed : Visibility.Visible;
        // The message is chosen in order: empty pattern, then invalid characters, then numbers. It
        // is set even when valid, but it stays hidden.
        ErrorText.Text = pattern.Length == 0
            ? "اكتب نمطًا للاسم."
            : pattern.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0
                ? "النمط يحتوي على رموز غير مسموحة في أسماء الملفات."
                : "رقم البداية وعدد الخانات يجب أن يكونا أرقامًا صحيحة.";
        ApplyButton.IsEnabled = valid;
        if (!valid) { PreviewList.ItemsSource = null; return; }

        var (start, digits) = nums!.Value;
        // Item i gets number start + i, so start 1 gives 1, 2, 3. The number is forced only when
        // there is more than one item.
        PreviewList.ItemsSource = _items.Select((item, i) => new Line(
            item.Name, Build(pattern, item.Name, item.IsFile, start + i, digits, _items.Count > 1))).ToList();
    }

    private void Apply_Click(object sender, RoutedEventArgs e)
    {
        if (ReadNumbers() is not { } nums) return;
        DialogHost.CloseDialogCommand.Execute(new BatchRenameResult(PatternBox.Text.Trim(), nums.Start, nums.Digits), this);
    }

    public record Line(string Old, string New);
}

/// <summary>نتيجة الحوار: النمط ورقم البداية وعدد الخانات.</summary>
public record BatchRenameResult(string Pattern, int Start, int Digits);
