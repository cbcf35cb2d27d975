/*
 * Loads a text file into an editor, tracks unsaved edits and writes the file back as UTF-8, adding
 * a byte order mark only if the file was read with one. Ctrl+S and the save button call Save.
 * Escape and the close button go through RequestClose, which asks about unsaved changes and closes
 * the dialog host with whether a save succeeded.
 */
using System;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Input;
using MaterialDesignThemes.Wpf;

namespace TaskManager.Views.Dialogs;

/// <summary>حوار محرر النص الداخلي، الذي يحتوي تبويبات الملفات النصية.</summary>
public partial class TextEditorDialog
{
    private readonly string _path;
    /// <summary>
    /// شكل BOM للملف كما قُرئ. StreamReader يكتشف الـ BOM عند فتح الملف ويخفيه عن
    /// TextBox.Text، فإن أعيد الحفظ بـ UTF8Encoding(false) ضاع الـ BOM.
    /// </summary>
    private readonly bool _hadBom;
    private bool _dirty;
    private bool _saved;
    private bool _loading;

    public TextEditorDialog(string displayName, string path)
    {
        InitializeComponent();
        _path = path;
        TitleText.Text = displayName;
        // While _loading is set, Editor_TextChanged ignores the change, so filling the editor from
        // the file does not mark it dirty.
        _loading = true;
        using (var reader = new StreamReader(path, new UTF8Encoding(false), detectEncodingFromByteOrderMarks: true))
        {
            Editor.Text = reader.ReadToEnd();
            // CurrentEncoding is read after ReadToEnd because the reader settles its encoding only
            // after inspecting the opening bytes; a non-empty preamble means a byte order mark was
            // found.
            _hadBom = reader.CurrentEncoding.GetPreamble().Length > 0;
        }
        _loading = false;
        UpdateState();

        Loaded += (_, _) => Editor.Focus();
        PreviewKeyDown += (_, e) =>
        {
            // Modifiers must equal Control exactly, so Ctrl+Shift+S does not save.
            if (e.Key == Key.S && Keyboard.Modifiers == ModifierKeys.Control)
            {
                e.Handled = true;
                Save();
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                RequestClose();
            }
        };
    }

    private void UpdateState()
    {
        // Unsaved changes take precedence over the saved message, which appears only after a save
        // with no edits since.
        StateText.Text = _dirty ? "● تغييرات غير محفوظة" : (_saved ? "تم الحفظ" : "بدون تغييرات");
        SaveButton.IsEnabled = _dirty;
    }

    private void Editor_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
    {
        if (_loading)
        {
            return;
        }
        _dirty = true;
        UpdateState();
    }

    private bool Save()
    {
        try
        {
            // UTF8Encoding(_hadBom) writes the byte order mark only when the file was read with
            // one. On failure, the dirty state is kept and the warning shows the exception
            // message.
            File.WriteAllText(_path, Editor.Text, new UTF8Encoding(_hadBom));
            _dirty = false;
            _saved = true;
            UpdateState();
            return true;
        }
        catch (Exception ex)
        {
            MessageBox.Show("تعذّر الحفظ: " + ex.Message, "محرر النص",
                MessageBoxButton.OK, MessageBoxImage.Warning);
            return false;
        }
    }

    private void RequestClose()
    {
        if (_dirty)
        {
            var answer = MessageBox.Show(
                "توجد تغييرات غير محفوظة. هل تريد حفظها قبل الإغلاق؟",
                "محرر النص", MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes);
            // Cancel, or Yes followed by a failed save, keeps the editor open; No closes without
            // saving.
            if (answer == MessageBoxResult.Cancel || (answer == MessageBoxResult.Yes && !Save()))
            {
                return;
            }
        }
        // The dialog result is true if any save in this session succeeded, even when later edits
        // were discarded.
        DialogHost.CloseDialogCommand.Execute(_saved, this);
    }

    private void Save_Click(object sender, RoutedEventArgs e) => Save();
    private void Close_Click(object sender, RoutedEventArgs e) => RequestClose();
}
