/*
 * Code-behind for a WPF task table that routes left-button presses by hand. One preview handler
 * maps presses on tagged cell elements, row buttons and drag grips to view-model commands, and
 * selection changes only through a per-row toggle, which feeds a bulk-actions bar. Each bulk
 * handler takes the grid's selected TaskItem objects, may show a picker or confirmation through
 * DialogHost on "RootDialog", then awaits a TasksViewModel method. PDF export builds a QuestPDF
 * document on a worker thread from the selection or from all shown task rows. Two drag fields are
 * set on a grip press and cleared when a drag starts; drops reorder rows only under manual sort.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using CommunityToolkit.Mvvm.Input;
using MaterialDesignThemes.Wpf;
using QuestPDF.Fluent;
using QuestPDF.Helpers;
using QuestPDF.Infrastructure;
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.ViewModels;
using TaskManager.Views.Dialogs;
using Color = System.Windows.Media.Color;
using Colors = System.Windows.Media.Colors;
using PdfColors = QuestPDF.Helpers.Colors;

namespace TaskManager.Views.Controls;

public partial class TaskTableView : UserControl
{
    // متغيّرات السحب والإفلات لإعادة ترتيب الصفوف (خاصة بوضع الترتيب اليدوي).
    private object? _dragCandidate;
    /// <summary>
    /// Window-relative press position, taken with GetPosition(null) so that later move positions
    /// are compared in the same coordinate space; it pairs with _dragCandidate, which holds the
    /// pressed row's item.
    /// </summary>
    private Point _dragStartPoint;
    /// <summary>
    /// Private data-format key used on both ends of a drag; TasksGrid_Drop reads only data stored
    /// under this key, so drags from anywhere else give null and are ignored.
    /// </summary>
    private const string DragRowFormat = "TaskManager.TaskTableRow";

    public TaskTableView()
    {
        // Must run before the AddHandler call below, because TasksGrid only exists once the XAML
        // has been loaded.
        InitializeComponent();
        // اشتراك صريح يشمل الأحداث المُعالَجة مسبقًا، حتى تصل نقرات عناصر الخلايا إلى المعالج.
        TasksGrid.AddHandler(PreviewMouseLeftButtonDownEvent, new MouseButtonEventHandler(TasksGrid_PreviewMouseLeftButtonDown), true);
    }

    /// <summary>
    /// The tests run in a fixed order, and the first match marks the press handled and returns. A
    /// button inside a tagged area is therefore invoked rather than the tag's action. The toggle
    /// test comes first, so a toggle that is itself a button takes the selection path. Any other
    /// press inside a row is swallowed, so the grid never changes the selection on its own.
    /// </summary>
    private void TasksGrid_PreviewMouseLeftButtonDown(object? sender, MouseButtonEventArgs e)
    {
        // Without a TasksViewModel nothing is handled, and the grid keeps its default click
        // behaviour.
        if (DataContext is not TasksViewModel vm) return;

        // مربّع الاختيار: يضيف/يحذف عنصر الصف الموجود تحت الماوس إلى/من التحديد المستمر.
        if (FindAncestorWithTag(e.OriginalSource as DependencyObject, "RowSelectToggle") is FrameworkElement selectToggle
            && selectToggle.DataContext is { } itemToToggle)
        {
            // Changing SelectedItems directly raises SelectionChanged, which updates the bulk bar
            // through TasksGrid_SelectionChanged.
            if (TasksGrid.SelectedItems.Contains(itemToToggle))
            {
                TasksGrid.SelectedItems.Remove(itemToToggle);
            }
            else
            {
                TasksGrid.SelectedItems.Add(itemToToggle);
            }
            // Handling the press stops the grid from also processing it, which would otherwise
            // replace the whole selection with this one row.
            e.Handled = true;
            return;
        }

        // كل زر داخل الصف يجب أن يبقى مفعّلاً بنقرة واحدة.
        if (FindAncestor<ButtonBase>(e.OriginalSource as DependencyObject) is { } actionButton)
        {
            // Once the press is handled the button never receives its own click, so
            // InvokeRowButton performs that click in its place.
            e.Handled = true;
            InvokeRowButton(actionButton);
            return;
        }

        // مقبض السحب المخصّص (PackIcon) يبدأ دائمًا سحب الصف.
        if (FindAncestorWithTag(e.OriginalSource as DependencyObject, "DragHandle") is FrameworkElement dragHandle)
        {
            // The grip is passed as sender so that the drag handler can read the row item from its
            // DataContext; handling the press keeps the grid from starting a selection.
            DragHandle_PreviewMouseLeftButtonDown(dragHandle, e);
            e.Handled = true;
            return;
        }

        // عنوان المهمة ينقل مباشرة إلى صفحة تفاصيل المهمة.
        if (FindAncestorWithTag(e.OriginalSource as DependencyObject, "TaskTitleClickTarget") is FrameworkElement taskTitleTargetFe
            && taskTitleTargetFe.DataContext is TaskItem taskTitleTargetTask)
        {
            // CanExecute is checked first, so a command that refuses the item is skipped silently;
            // the press is consumed either way.
            if (vm.OpenTaskDetailCommand.CanExecute(taskTitleTargetTask))
            {
                vm.OpenTaskDetailCommand.Execute(taskTitleTargetTask);
            }
            e.Handled = true;
            return;
        }

        // رابط المهمة: يُفتح مباشرة عند النقر عليه.
        if (FindAncestorWithTag(e.OriginalSource as DependencyObject, "TaskLinkClickTarget") is FrameworkElement taskLinkTargetFe
            && taskLinkTargetFe.DataContext is TaskItem taskLinkTargetTask)
        {
            // An empty or whitespace link does nothing but still consumes the click.
            if (!string.IsNullOrWhiteSpace(taskLinkTargetTask.LinkUrl))
            {
                try
                {
                    // UseShellExecute lets the operating system open the URL with its default
                    // handler; without it the string would be treated as the path of a program to
                    // run.
                    Process.Start(new ProcessStartInfo(taskLinkTargetTask.LinkUrl) { UseShellExecute = true });
                }
                catch
                {
                    // الرابط غير صالح أو لا يوجد برنامج لفتحه — لا نعطل الجدول.
                }
            }
            e.Handled = true;
            return;
        }

        // رابط السجل الزمني للمهمة: يفتح سجل المهمة.
        if (FindAncestorWithTag(e.OriginalSource as DependencyObject, "TaskHistoryClickTarget") is FrameworkElement taskHistoryTargetFe
            && taskHistoryTargetFe.DataContext is TaskItem taskHistoryTargetTask)
        {
            if (vm.ShowHistoryCommand.CanExecute(taskHistoryTargetTask))
            {
                vm.ShowHistoryCommand.Execute(taskHistoryTargetTask);
            }
            e.Handled = true;
            return;
        }

        // عنوان صف المجلد ينقل مباشرة إلى صفحته.
        if (FindAncestorWithTag(e.OriginalSource as DependencyObject, "FolderTitleClickTarget") is FrameworkElement folderTargetFe
            && folderTargetFe.DataContext is FolderRow folderRow)
        {
            // Folder rows are bound to a FolderRow wrapper, and the command receives the wrapped
            // Folder rather than the row.
            if (vm.OpenFolderCommand.CanExecute(folderRow.Folder))
            {
                vm.OpenFolderCommand.Execute(folderRow.Folder);
            }
            e.Handled = true;
            return;
        }

        // عنوان صف الملاحظة ينقل مباشرة إلى صفحة تفاصيل الملاحظة.
        if (FindAncestorWithTag(e.OriginalSource as DependencyObject, "NoteTitleClickTarget") is FrameworkElement noteFe
            && noteFe.DataContext is StickyNote stickyNote)
        {
            if (vm.OpenStickyNoteCommand.CanExecute(stickyNote))
            {
                vm.OpenStickyNoteCommand.Execute(stickyNote);
            }
            e.Handled = true;
            return;
        }

        // النقر في باقي الصف لا يغيّر التحديد؛ التحديد يتم عبر مربّع الاختيار.
        if (FindAncestor<DataGridRow>(e.OriginalSource as DependencyObject) is not null)
        {
            // Only presses inside a DataGridRow are consumed; presses on headers or on empty grid
            // space keep their default behaviour.
            e.Handled = true;
        }
    }

    /// <summary>
    /// Performs a click on a button whose real click was suppressed by the preview handler. A
    /// ToggleButton's IsChecked is flipped first, with null counted as unchecked so it becomes
    /// true, so that a command sees the new state. The bound command runs when it accepts its
    /// parameter. Otherwise, including when a command exists but refuses the parameter, a Click
    /// routed event is raised so that XAML Click handlers still fire.
    /// </summary>
    private static void InvokeRowButton(ButtonBase button)
    {
        if (button is ToggleButton toggleButton)
        {
            toggleButton.IsChecked = !(toggleButton.IsChecked ?? false);
        }

        if (button.Command is { } command && command.CanExecute(button.CommandParameter))
        {
            command.Execute(button.CommandParameter);
        }
        else
        {
            button.RaiseEvent(new RoutedEventArgs(ButtonBase.ClickEvent, button));
        }
    }

    private void TasksGrid_SelectionChanged(object? sender, SelectionChangedEventArgs e)
    {
        // Only TaskItem entries are counted. With 3 tasks and 1 note selected, the bar shows the
        // number 3; with only a note selected, the bar stays collapsed.
        var count = TasksGrid.SelectedItems.OfType<TaskItem>().Count();
        BulkActionsBar.Visibility = count > 0 ? Visibility.Visible : Visibility.Collapsed;
        BulkSelectionCountText.Text = $"{count} محدد";
    }

    private void FolderMenuButton_Click(object sender, RoutedEventArgs e)
    {
        // The menu is rebuilt on every click from vm.Folders, so it reflects the current folder
        // list. The first item carries a null folder and clears the filter; the separator is added
        // only when at least one folder follows it.
        if (sender is not Button button || DataContext is not TasksViewModel vm) return;
        var menu = new ContextMenu
        {
            PlacementTarget = button,
            Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
        };
        menu.Items.Add(CreateFolderMenuItem("عرض الكل", folder: null, isSelected: vm.OpenedFolder is null));
        if (vm.Folders.Count > 0)
        {
            menu.Items.Add(new Separator());
        }
        foreach (var folder in vm.Folders)
        {
            // The check mark is matched by Id rather than by reference, so a folder reloaded as a
            // new object still shows as checked.
            menu.Items.Add(CreateFolderMenuItem(folder.DisplayPath, folder, isSelected: vm.OpenedFolder?.Id == folder.Id));
        }

        menu.IsOpen = true;
    }

    private MenuItem CreateFolderMenuItem(string label, Folder? folder, bool isSelected)
    {
        // Tag carries the Folder, or null for the show-all item, and SelectFolderFromMenu_Click
        // reads it back.
        var item = new MenuItem { Header = label, Tag = folder, IsCheckable = true, IsChecked = isSelected };
        item.FontWeight = isSelected ? FontWeights.SemiBold : FontWeights.Normal;

        item.Click += SelectFolderFromMenu_Click;
        return item;
    }

    private void SelectFolderFromMenu_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not TasksViewModel vm) return;
        // Any item whose Tag is not a Folder, including the show-all item with its null Tag,
        // clears OpenedFolder.
        if (sender is MenuItem item && item.Tag is Folder folder)
        {
            vm.OpenedFolder = folder;
        }
        else
        {
            vm.OpenedFolder = null;
        }
    }

    private void ColumnVisibilityButton_Click(object sender, RoutedEventArgs e)
    {
        if (sender is not Button button) return;
        // Each item is tied to its DataGridColumn through Tag and starts checked when that column
        // is Visible. StaysOpenOnClick on the items lets several columns be toggled in one
        // opening.
        var menu = new ContextMenu
        {
            PlacementTarget = button,
            Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
        };
        AddColumnVisibilityMenuItem(menu, "المشروع", ProjectColumn);
        AddColumnVisibilityMenuItem(menu, "تاريخ الاستحقاق", DueDateColumn);
        AddColumnVisibilityMenuItem(menu, "الأولوية", PriorityColumn);
        AddColumnVisibilityMenuItem(menu, "الحالة", StatusColumn);
        AddColumnVisibilityMenuItem(menu, "المحتوى", ContentColumn);
        menu.IsOpen = true;
    }

    private static void AddColumnVisibilityMenuItem(ContextMenu menu, string label, DataGridColumn column)
    {
        var item = new MenuItem
        {
            Header = label,
            Tag = column,
            IsCheckable = true,
            IsChecked = column.Visibility == Visibility.Visible,
            StaysOpenOnClick = true
        };
        item.Click += ToggleColumnVisibility_Click;
        menu.Items.Add(item);
    }

    private static void ToggleColumnVisibility_Click(object sender, RoutedEventArgs e)
    {
        if (sender is MenuItem item && item.Tag is DataGridColumn column)
        {
            // Because the item is checkable, IsChecked has already flipped when Click arrives, so
            // the new state is applied as it stands. A Hidden column starts unchecked and becomes
            // Visible on its first click.
            column.Visibility = item.IsChecked ? Visibility.Visible : Visibility.Collapsed;
        }
    }

    private async void ShowFullContent_Click(object sender, RoutedEventArgs e)
    {
        if (sender is not FrameworkElement button || button.DataContext is not TaskItem task) return;
        // The dialog is awaited only so the handler finishes when it closes; nothing is read from
        // its result.
        await DialogHost.Show(new TaskContentPreviewDialog(task), "RootDialog");
    }

    private async void EditContentSummary_Click(object sender, RoutedEventArgs e)
    {
        if (sender is not FrameworkElement button || button.DataContext is not TaskItem task) return;
        if (DataContext is not TasksViewModel viewModel) return;

        // Any close that does not return a TaskContentSummaryResult, such as a cancel, becomes
        // null through the as cast, and nothing is saved.
        var result = await DialogHost.Show(new TaskContentSummaryDialog(task), "RootDialog") as TaskContentSummaryResult;
        if (result is null) return;

        await viewModel.SaveTaskContentSummaryAsync(task, result.ContentSummary, result.UseChatContentForSummary);
    }

    // ===== إجراءات التحديد الجماعي =====
    private void BulkSelectAll_Click(object sender, RoutedEventArgs e) => TasksGrid.SelectAll();

    /// <summary>
    /// UnselectAll raises SelectionChanged, which collapses the bulk bar.
    /// </summary>
    private void BulkClearSelection_Click(object sender, RoutedEventArgs e) => TasksGrid.UnselectAll();

    private async void BulkMoveToFolder_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not TasksViewModel vm) return;
        // The selection is copied into a list before the dialog is awaited, so selection changes
        // made while the dialog is open don't alter which tasks get moved.
        var tasks = TasksGrid.SelectedItems.OfType<TaskItem>().ToList();
        if (tasks.Count == 0) return;
        // نختار المجلد بحوار المُكتشف الهرمي.
        // نعتمد كائن المجلد الفعلي المختار لا الاسم فقط، لأن الاسم المعروض قد لا يكون مسار العرض الصحيح.
        var pick = await DialogHost.Show(new ContainerPickerDialog("نقل إلى مجلد",
            $"اختر المجلد الذي تريد نقل {tasks.Count} مهمة إليه", "نقل", vm.Folders, true, "المستوى الأعلى (بلا مجلد أب)", null), "RootDialog");
        int? targetFolderId;
        // The root sentinel is compared by reference and maps to a null folder id, meaning the top
        // level. Any result other than the sentinel or a Folder, such as a cancel, returns without
        // moving anything.
        if (pick == ContainerPickerDialog.RootContainer)
        {
            targetFolderId = null;
        }
        else if (pick is Folder moveTarget)
        {
            targetFolderId = moveTarget.Id;
        }
        else
        {
            return;
        }
        await vm.MoveTasksAsync(tasks, targetFolderId);
    }

    /// <summary>Copies of the selected tasks go into the picked folder, or to the top level.</summary>
    private async void BulkCopyToFolder_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not TasksViewModel vm) return;
        var tasks = TasksGrid.SelectedItems.OfType<TaskItem>().ToList();
        var pick = await DialogHost.Show(new ContainerPickerDialog("نسخ إلى مجلد",
            $"اختر المجلد الذي تريد نسخ {tasks.Count} مهمة إليه", "نسخ", vm.Folders, true, "المستوى الأعلى (بلا مجلد أب)", null), "RootDialog");
        // Only the root sentinel or a Folder leads to a copy; a cancel or any other result skips
        // it. The target id is read from pick when it is a Folder.
        if (pick == ContainerPickerDialog.RootContainer || pick is Folder)
            await vm.DuplicateTasksAsync(tasks, (pick as Folder)?.Id);
    }

    private async void BulkChangeDueDate_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not TasksViewModel vm) return;
        var tasks = TasksGrid.SelectedItems.OfType<TaskItem>().ToList();
        if (tasks.Count == 0) return;
        // The dialog signals a cancel with false, which Equals tells apart from a null result. Any
        // other result goes through as DateTime?, so a null or non-date result reaches
        // ChangeDueDateAsync as null.
        var date = await DialogHost.Show(new ChangeDueDateDialog(tasks.Count), "RootDialog");
        if (Equals(date, false)) return;
        await vm.ChangeDueDateAsync(tasks, date as DateTime?);
    }

    private void BulkStatusMenu_Click(object sender, RoutedEventArgs e)
    {
        // The menu is declared on the button in XAML. Setting PlacementTarget and IsOpen here
        // opens it on a left click, since a ContextMenu otherwise opens only on a right click.
        if (sender is not Button button || button.ContextMenu is not { } menu) return;
        menu.PlacementTarget = button;
        menu.IsOpen = true;
    }

    private async void BulkSetStatus_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not TasksViewModel vm) return;
        // Each menu item carries its TaskState in Tag; an item without one is ignored.
        if (sender is not MenuItem { Tag: TaskState targetState }) return;
        var tasks = TasksGrid.SelectedItems.OfType<TaskItem>().ToList();
        if (tasks.Count == 0) return;
        await vm.ChangeStatusAsync(tasks, targetState);
    }

    private async void BulkDelete_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not TasksViewModel vm) return;
        var tasks = TasksGrid.SelectedItems.OfType<TaskItem>().ToList();
        if (tasks.Count == 0) return;
        // Only a literal true result proceeds; a cancel, a false or a null deletes nothing.
        var confirmed = await DialogHost.Show(new ConfirmDialog($"هل تريد حذف {tasks.Count} مهمة نهائيًا؟"), "RootDialog");
        if (confirmed is not true) return;
        await vm.DeleteTasksAsync(tasks);
    }

    // إعادة توجيه عجلة الفأرة: عندما لا يملك الجدول مساحة كافية للتمرير داخله يُمرَّر العمود كاملًا.
    private void DataGrid_PreviewMouseWheel(object? sender, MouseWheelEventArgs e)
    {
        // If the grid's inner ScrollViewer can still move in the wheel's direction, the event is
        // left to it. Otherwise the event is handled and re-raised on the nearest enclosing
        // ScrollViewer. For example, Delta 120 at VerticalOffset 0, or Delta -120 at an offset
        // equal to ScrollableHeight, is passed outward.
        if (sender is not DependencyObject grid) return;
        var gridScrollViewer = FindDescendantScrollViewer(grid);
        if (gridScrollViewer is not null)
        {
            var canScrollUp = e.Delta > 0 && gridScrollViewer.VerticalOffset > 0d;
            var canScrollDown = e.Delta < 0 && gridScrollViewer.VerticalOffset < gridScrollViewer.ScrollableHeight;
            if (canScrollUp || canScrollDown)
            {
                return;
            }
        }

        // The search starts from the grid's parent, so the grid's own inner viewer, which lies
        // below the grid, can't be found here.
        var columnScrollViewer = FindAncestorScrollViewer(grid);
        if (columnScrollViewer is null) return;
        e.Handled = true;
        // A new MouseWheelEventArgs carries the same device, timestamp and delta. Raising it on
        // the outer viewer scrolls that viewer as if it had been wheeled directly.
        columnScrollViewer.RaiseEvent(new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
        {
            RoutedEvent = MouseWheelEvent,
            Source = sender
        });
    }

    /// <summary>
    /// Depth-first search in child order; it returns the first ScrollViewer found, or null when the
    /// subtree has none.
    /// </summary>
    private static ScrollViewer? FindDescendantScrollViewer(DependencyObject root)
    {
        var count = System.Windows.Media.VisualTreeHelper.GetChildrenCount(root);
        for (var i = 0; i < count; i++)
        {
            var child = System.Windows.Media.VisualTreeHelper.GetChild(root, i);
            if (child is ScrollViewer scrollViewer) return scrollViewer;
            if (FindDescendantScrollViewer(child) is { } nested) return nested;
        }
        return null;
    }

    /// <summary>
    /// Follows visual parents only, and starts above the element itself.
    /// </summary>
    private static ScrollViewer? FindAncestorScrollViewer(DependencyObject element)
    {
        var parent = System.Windows.Media.VisualTreeHelper.GetParent(element);
        while (parent is not null)
        {
            if (parent is ScrollViewer scrollViewer) return scrollViewer;
            parent = System.Windows.Media.VisualTreeHelper.GetParent(parent);
        }
        return null;
    }

    /// <summary>
    /// Any null, blank or unparseable value gives Gray. ColorConverter accepts both named colours
    /// and # hex forms, and it throws on anything else, which the catch turns into the fallback.
    /// </summary>
    private static Color ParseColor(string? hex)
    {
        if (string.IsNullOrWhiteSpace(hex)) return Colors.Gray;
        try
        {
            return (Color)ColorConverter.ConvertFromString(hex);
        }
        catch
        {
            return Colors.Gray;
        }
    }

    // ===== تصدير PDF نصّي جدولي بمعلومات المستخدم =====
    private static Color PrintPriorityColor(TaskPriority priority) => priority switch
    {
        TaskPriority.High => Color.FromRgb(0xE5, 0x39, 0x35),
        TaskPriority.Medium => Color.FromRgb(0xFB, 0x8C, 0x00),
        TaskPriority.Low => Color.FromRgb(0x43, 0xA0, 0x47),
        _ => Colors.Gray
    };

    /// <summary>
    /// Being overdue outranks the stored status, and PrintStatusLabel uses the same precedence, so
    /// the colour, the label and the title border always agree. Any status other than InProgress or
    /// Completed takes the last arm.
    /// </summary>
    private static Color PrintStatusColor(TaskItem task)
    {
        if (task.IsOverdue) return Color.FromRgb(0xEF, 0x44, 0x44);
        return task.Status switch
        {
            TaskState.InProgress => Color.FromRgb(0xF5, 0x9E, 0x0B),
            TaskState.Completed => Color.FromRgb(0x22, 0xC5, 0x5E),
            _ => Color.FromRgb(0x9C, 0xA3, 0xAF)
        };
    }

    /// <summary>
    /// An enum value with no arm prints its enum name.
    /// </summary>
    private static string PrintPriorityLabel(TaskPriority priority) => priority switch
    {
        TaskPriority.High => "عالية",
        TaskPriority.Medium => "متوسطة",
        TaskPriority.Low => "منخفضة",
        _ => priority.ToString()
    };

    private static string PrintStatusLabel(TaskItem task)
    {
        if (task.IsOverdue) return "متأخرة";
        return task.Status switch
        {
            TaskState.InProgress => "قيد التنفيذ",
            TaskState.Completed => "مكتملة",
            _ => "لم تبدأ"
        };
    }

    #region PDF export
    /// <summary>
    /// Export runs in this order: options dialog, save dialog, choice of tasks, progress dialog,
    /// background build, completion screen. A cancel at either of the first two dialogs returns
    /// before any file is written.
    /// </summary>
    private async void ExportPdf_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not TasksViewModel vm) return;
        // The suggested title is the opened folder's Name, or a fixed fallback when no folder is
        // open.
        var dialogResult = await DialogHost.Show(new PdfExportOptionsDialog(vm.OpenedFolder?.Name ?? "قائمة المهام"), "RootDialog");
        if (dialogResult is not PdfExportOptions options) return;

        var dlg = new Microsoft.Win32.SaveFileDialog
        {
            Filter = "ملف PDF|*.pdf",
            FileName = options.Title + ".pdf"
        };
        // ShowDialog returns bool?, and only true continues; both false and null stop the export.
        if (dlg.ShowDialog() != true) return;

        // نستخدم المهام المحددة فقط إن وُجدت وإلا كل المعروض في الجدول.
        var selected = TasksGrid.SelectedItems.OfType<TaskItem>().ToList();
        // Only TaskItem rows are exported; folder and note rows in CombinedRows are skipped. The
        // list is fixed here, before the background work starts.
        var tasksToExport = selected.Count > 0 ? selected : vm.CombinedRows.OfType<TaskItem>().ToList();

        // شاشة انتظار تغطي مدة التصدير.
        var progressDialog = new ExportProgressDialog();
        // Holds the task returned by DialogHost.Show, which completes when the progress dialog
        // closes; it stays null if Show throws.
        Task? progressOpened = null;
        try
        {
            // يفتح بلا انتظار حتى يعمل التصدير في الخلفية.
            progressOpened = DialogHost.Show(progressDialog, "RootDialog");
        }
        catch (InvalidOperationException)
        {
            // إن تعذر فتح الحوار (نافذة مغلقة مثلاً) نكمل التصدير بلا شاشة انتظار.
        }
        try
        {
            var pageSize = ResolvePageSize(options);
            var filePath = dlg.FileName;
            // GeneratePdf runs inside Task.Run so that layout and file writing don't block the UI
            // thread. The await resumes on the UI thread, so ShowCompleted and the MessageBox run
            // there.
            await Task.Run(() => BuildPdfExportDocument(vm, tasksToExport, pageSize, options).GeneratePdf(filePath));
            // تعرض الشاشة حالة الإنجاز بدل إغلاقها.
            progressDialog.ShowCompleted(filePath);
        }
        catch (Exception ex)
        {
            try
            {
                // Closing RootDialog removes the progress dialog so the message box is not left
                // behind it. Closing it also completes progressOpened, so the await below returns.
                DialogHost.Close("RootDialog");
            }
            catch
            {
                // لا يوجد حوار مفتوح.
            }
            MessageBox.Show(Window.GetWindow(this), "تعذر تصدير الملف: " + ex.Message, "خطأ", MessageBoxButton.OK, MessageBoxImage.Warning);
        }
        // بانتظار إغلاق المستخدم حتى لا يُعاد فتح الحوار فوق شاشة الإنجاز.
        if (progressOpened is not null)
        {
            try
            {
                // Awaited after the try/catch, so the handler only returns once the progress or
                // completion screen has been closed.
                await progressOpened;
            }
            catch
            {
                // تعذر فتح الحوار أصلاً؛ لا شيء نغلقه.
            }
        }
    }

    private static PageSize ResolvePageSize(PdfExportOptions options)
    {
        // Any SizeKey other than "A4" gives Letter. Landscape() swaps the page's width and height.
        var size = options.SizeKey == "A4" ? PageSizes.A4 : PageSizes.Letter;
        return options.Landscape ? size.Landscape() : size;
    }

    /// <summary>
    /// Describes the whole document. Content documents are resolved first, so a task with nothing
    /// to show gets a dash cell. columnCount must equal the number of defined columns and the
    /// number of cells in each row, because the spacer and rule cells span exactly that many. For
    /// example, with only content and status switched on, the count is 3 + 1 + 1 = 5.
    /// </summary>
    private static IDocument BuildPdfExportDocument(TasksViewModel vm, List<TaskItem> tasks, PageSize pageSize, PdfExportOptions options)
    {
        var contentDocuments = new List<(TaskItem Task, FlowDocument Document)>();
        if (options.IncludeContent)
        {
            foreach (var task in tasks)
            {
                var document = GetExportContentDocument(task);
                if (document is not null)
                {
                    contentDocuments.Add((task, document));
                }
            }
        }
        // Keyed by TaskItem, so a lookup finds the document for that same task. ToDictionary
        // throws on a duplicate key, and the export's catch would then report the failure.
        var contentByTask = contentDocuments.ToDictionary(item => item.Task);

        // The fixed three columns are the row number, the completion mark and the title.
        var columnCount = 3
            + (options.IncludeContent ? 1 : 0)
            + (options.IncludeProject ? 1 : 0)
            + (options.IncludeDueDate ? 1 : 0)
            + (options.IncludePriority ? 1 : 0)
            + (options.IncludeStatus ? 1 : 0);

        return Document.Create(container =>
        {
            container.Page(page =>
            {
                page.Size(pageSize);
                page.Margin(28);
                // Content is laid out right to left, so the first defined column, the row number,
                // sits at the right edge.
                page.ContentFromRightToLeft();
                page.DefaultTextStyle(x => x.FontSize(10).FontFamily("Segoe UI"));

                // الترويسة.
                page.Header().Column(header =>
                {
                    header.Item().Row(row =>
                    {
                        // This empty 140-pt item balances the 140-pt user-name item on the other
                        // side, which keeps the title centred.
                        row.ConstantItem(140);
                        row.RelativeItem().Column(titleColumn =>
                        {
                            titleColumn.Item().AlignCenter().Text(options.Title).FontSize(18).Bold();
                            // The timestamp is taken at build time; hh:mm tt is a 12-hour clock
                            // with the current culture's AM/PM designator.
                            titleColumn.Item().AlignCenter().Text($"تاريخ التصدير: {DateTime.Now:yyyy/MM/dd hh:mm tt}").FontSize(9).FontColor(PdfColors.Grey.Darken1);
                        });
                        row.ConstantItem(140).AlignLeft().AlignBottom().Text(vm.CurrentUserName).FontSize(10).SemiBold();
                    });

                    header.Item().PaddingTop(8).Row(row =>
                    {
                        // The chip counts cover only the exported tasks. The trailing RelativeItem
                        // takes up the remaining width, so the chips stay packed together at the
                        // start of the row.
                        row.AutoItem().Element(c => SummaryChipStyle(c, Color.FromRgb(0x64, 0x74, 0x8B)))
                            .Text($"الإجمالي: {tasks.Count}").FontSize(9).FontColor(PdfColors.White);
                        row.AutoItem().PaddingRight(6).Element(c => SummaryChipStyle(c, Color.FromRgb(0x22, 0xC5, 0x5E)))
                            .Text($"مكتملة: {tasks.Count(t => t.IsCompleted)}").FontSize(9).FontColor(PdfColors.White);
                        row.AutoItem().PaddingRight(6).Element(c => SummaryChipStyle(c, Color.FromRgb(0xEF, 0x44, 0x44)))
                            .Text($"متأخرة: {tasks.Count(t => t.IsOverdue)}").FontSize(9).FontColor(PdfColors.White);
                        row.RelativeItem();
                    });
                });

                // الجدول.
                page.Content().PaddingTop(10).Table(table =>
                {
                    table.ColumnsDefinition(columns =>
                    {
                        // The table places cells in definition order and wraps after the last
                        // column. The header and every data row must therefore emit their cells in
                        // this same order, with the same optional columns switched on.
                        columns.ConstantColumn(26);
                        columns.ConstantColumn(22);
                        columns.RelativeColumn(3);
                        if (options.IncludeContent) columns.RelativeColumn(2);
                        if (options.IncludeProject) columns.ConstantColumn(85);
                        if (options.IncludeDueDate) columns.ConstantColumn(85);
                        if (options.IncludePriority) columns.ConstantColumn(60);
                        if (options.IncludeStatus) columns.ConstantColumn(70);
                    });

                    table.Header(headerRow =>
                    {
                        headerRow.Cell().Element(HeaderCellStyle).AlignCenter().Text("#").FontSize(9).Bold();
                        headerRow.Cell().Element(HeaderCellStyle).Text("");
                        headerRow.Cell().Element(HeaderCellStyle).Text("المهمة").FontSize(9).Bold();
                        if (options.IncludeContent)
                        {
                            headerRow.Cell().Element(HeaderCellStyle).Text("المحتوى").FontSize(9).Bold();
                        }
                        if (options.IncludeProject)
                        {
                            headerRow.Cell().Element(HeaderCellStyle).AlignCenter().Text("المشروع").FontSize(9).Bold();
                        }
                        if (options.IncludeDueDate)
                        {
                            headerRow.Cell().Element(HeaderCellStyle).AlignCenter().Text("تاريخ الاستحقاق").FontSize(9).Bold();
                        }
                        if (options.IncludePriority)
                        {
                            headerRow.Cell().Element(HeaderCellStyle).AlignCenter().Text("الأولوية").FontSize(9).Bold();
                        }
                        if (options.IncludeStatus)
                        {
                            headerRow.Cell().Element(HeaderCellStyle).AlignCenter().Text("الحالة").FontSize(9).Bold();
                        }
                        // A full-width cell 1 pt tall draws a rule under the header; as part of
                        // Header it repeats on every page.
                        headerRow.Cell().ColumnSpan((uint)columnCount).Height(1).Background(PdfColors.Grey.Lighten1);
                    });

                    // صفوف البيانات.
                    var rowNumber = 1;
                    foreach (var task in tasks)
                    {
                        var isCompleted = task.IsCompleted;
                        // Each optional branch below emits exactly one cell, as both sides of the
                        // content and project branches do. A branch that skipped its cell would
                        // shift every later cell into the wrong column.
                        table.Cell().Element(GridCellStyle).AlignCenter().Text(rowNumber.ToString());
                        table.Cell().Element(GridCellStyle).AlignCenter().Text(isCompleted ? "☑" : "☐")
                            .FontColor(isCompleted ? "#16A34A" : PdfColors.Grey.Medium);

                        // The title cell's border colour follows the task's status through
                        // TitleCellStyle. A link pill is added only when LinkUrl is not blank, and
                        // it uses a default label when LinkLabel is blank.
                        table.Cell().Element(c => TitleCellStyle(c, task)).Row(row =>
                        {
                            row.RelativeItem().Text(task.Title).FontColor("#1F2937");
                            if (!string.IsNullOrWhiteSpace(task.LinkUrl))
                            {
                                row.AutoItem().PaddingRight(6).AlignMiddle()
                                    .Element(e => PillStyle(e, EffectiveLinkColor(task)))
                                    .Hyperlink(task.LinkUrl)
                                    .Text(string.IsNullOrWhiteSpace(task.LinkLabel) ? "فتح الرابط" : task.LinkLabel)
                                    .FontSize(8).FontColor(PdfColors.White);
                            }
                        });

                        if (options.IncludeContent)
                        {
                            // The lookup fails for tasks whose GetExportContentDocument returned
                            // null, and those tasks get a dash.
                            if (contentByTask.TryGetValue(task, out var content))
                            {
                                table.Cell().Element(GridCellStyle).Column(contentColumn =>
                                {
                                    contentColumn.Spacing(2);
                                    // Each block of the FlowDocument is rendered into the cell's
                                    // column by TaskContentPdfRenderer.
                                    foreach (var block in content.Document.Blocks)
                                    {
                                        TaskContentPdfRenderer.RenderBlockToPdf(contentColumn, block);
                                    }
                                });
                            }
                            else
                            {
                                table.Cell().Element(GridCellStyle).Text("—").FontColor("#475569");
                            }
                        }

                        if (options.IncludeProject)
                        {
                            if (task.Project is { } project)
                            {
                                table.Cell().Element(GridCellStyle).AlignCenter().AlignMiddle()
                                    .Element(e => PillStyle(e, ParseColor(project.Color)))
                                    .Text(project.Name).FontSize(8).FontColor(PdfColors.White);
                            }
                            else
                            {
                                table.Cell().Element(GridCellStyle).AlignCenter().Text("—");
                            }
                        }

                        if (options.IncludeDueDate)
                        {
                            // A null due date prints a dash; otherwise the date uses the fixed
                            // yyyy/MM/dd pattern.
                            table.Cell().Element(GridCellStyle).AlignCenter().Text(task.DueDate?.ToString("yyyy/MM/dd") ?? "—");
                        }

                        if (options.IncludePriority)
                        {
                            table.Cell().Element(GridCellStyle).AlignCenter().AlignMiddle()
                                .Element(e => PillStyle(e, PrintPriorityColor(task.Priority)))
                                .Text(PrintPriorityLabel(task.Priority)).FontSize(8).FontColor(PdfColors.White);
                        }

                        if (options.IncludeStatus)
                        {
                            table.Cell().Element(GridCellStyle).AlignCenter().AlignMiddle()
                                .Element(e => PillStyle(e, PrintStatusColor(task)))
                                .Text(PrintStatusLabel(task)).FontSize(8).FontColor(PdfColors.White);
                        }

                        // After each task, two full-width cells, an 8-pt gap and a 1-pt rule, fill
                        // a row of their own so that the next task starts on a fresh row.
                        table.Cell().ColumnSpan((uint)columnCount).Height(8);
                        table.Cell().ColumnSpan((uint)columnCount).Height(1).Background(PdfColors.Grey.Lighten2);
                        rowNumber++;
                    }
                });

                // التذييل.
                page.Footer().Column(footer =>
                {
                    // The footer shows a fixed name with the generation date, and below it the
                    // page number.
                    footer.Item().AlignCenter().Text(x =>
                    {
                        x.Span("TaskManager — ");
                        x.Span(DateTime.Now.ToString("yyyy-MM-dd"));
                    });
                    footer.Item().AlignCenter().Text(x =>
                    {
                        x.CurrentPageNumber().FontSize(9).FontColor(PdfColors.Grey.Darken1);
                    });
                });
            });
        });
    }

    /// <summary>
    /// Chooses the source in this order. The summary text is used when chat content is off and the
    /// summary is not blank. The rich content is used when chat content is on and it has something
    /// to render. Otherwise the trimmed Description is used, and null comes back when that is blank
    /// too. For example, with the flag on but the rich content empty, the summary is ignored and
    /// the description is used.
    /// </summary>
    private static FlowDocument? GetExportContentDocument(TaskItem task)
    {
        if (!task.UseChatContentForSummary && !string.IsNullOrWhiteSpace(task.ContentSummary))
        {
            return PlainTextDocument(task.ContentSummary);
        }

        if (task.UseChatContentForSummary)
        {
            var richDocument = TaskContentPdfRenderer.ParseRichContent(task.RichContentXaml);
            if (richDocument is not null && TaskContentPdfRenderer.HasRenderableContent(richDocument))
            {
                return richDocument;
            }
        }

        var description = task.Description?.Trim();
        if (string.IsNullOrWhiteSpace(description)) return null;
        return PlainTextDocument(description);
    }

    private static FlowDocument PlainTextDocument(string text)
    {
        // The text goes into one right-to-left paragraph inside a right-to-left document, matching
        // the page's direction.
        var paragraph = new Paragraph(new Run(text))
        {
            FlowDirection = FlowDirection.RightToLeft,
            TextAlignment = TextAlignment.Left
        };
        return new FlowDocument(paragraph) { FlowDirection = FlowDirection.RightToLeft };
    }

    /// <summary>
    /// Same chip shape as PillStyle, used here for the header's count badges.
    /// </summary>
    private static IContainer SummaryChipStyle(IContainer container, Color color)
        => container.Background(ToHex(color)).CornerRadius(10).PaddingVertical(3).PaddingHorizontal(8);

    private static IContainer HeaderCellStyle(IContainer container)
        => container.Background("#F1F5F9").PaddingVertical(6).PaddingHorizontal(3);

    private static IContainer GridCellStyle(IContainer container)
        => container.PaddingVertical(5).PaddingHorizontal(4);

    /// <summary>
    /// A 4-pt right border in the status colour marks each title cell.
    /// </summary>
    private static IContainer TitleCellStyle(IContainer container, TaskItem task)
        => container.Background("#F8FAFC").BorderRight(4).BorderColor(ToHex(PrintStatusColor(task))).CornerRadius(6).PaddingVertical(5).PaddingHorizontal(6);

    private static IContainer PillStyle(IContainer container, Color color)
        => container.Background(ToHex(color)).CornerRadius(10).PaddingVertical(3).PaddingHorizontal(8);

    private static IContainer TaskContentCellStyle(IContainer container, TaskItem task)
        => container.Background("#F8FAFC").BorderRight(4).BorderColor(ToHex(PrintStatusColor(task))).CornerRadius(6).Padding(10);

    /// <summary>
    /// A blank LinkColor gets a fixed default colour; a value that is set but unparseable falls
    /// back to ParseColor's Gray.
    /// </summary>
    private static Color EffectiveLinkColor(TaskItem task)
        => !string.IsNullOrWhiteSpace(task.LinkColor) ? ParseColor(task.LinkColor) : Color.FromRgb(0x25, 0x63, 0xEB);

    /// <summary>
    /// Alpha is dropped. For example, a colour with alpha 0x80 and RGB 0x12, 0xAB, 0x0C gives
    /// "#12AB0C".
    /// </summary>
    private static string ToHex(Color color) => $"#{color.R:X2}{color.G:X2}{color.B:X2}";

    #endregion

    /// <summary>
    /// Escape cancels quick add, and Enter commits it. Every other key passes through to the
    /// TextBox untouched.
    /// </summary>
    private async void QuickAddTextBox_KeyDown(object sender, KeyEventArgs e)
    {
        if (DataContext is not TasksViewModel vm) return;
        if (e.Key == Key.Escape)
        {
            e.Handled = true;
            vm.CancelQuickAdd();
            return;
        }

        if (e.Key != Key.Enter) return;
        e.Handled = true;
        await vm.CommitQuickAddAsync();
        // If the view model is still in quick-add mode after the commit, focus returns to the box
        // so the next entry can be typed straight away.
        if (vm.IsQuickAdding && sender is TextBox box)
        {
            box.Focus();
        }
    }

    private void QuickAddTextBox_LostFocus(object sender, RoutedEventArgs e)
    {
        // Losing focus cancels only an empty title; typed text stays until Enter or Escape.
        if (DataContext is TasksViewModel vm && vm.IsQuickAdding && string.IsNullOrWhiteSpace(vm.QuickAddTitle))
        {
            vm.CancelQuickAdd();
        }
    }

    private void QuickAddTextBox_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
        // Only the change to visible moves focus; hiding the box does nothing.
        if (sender is not TextBox textBox || !textBox.IsVisible) return;
        // التركيز مؤجَّل حتى تكتمل البصريات؛ Keyboard.Focus ينقل تركيز لوحة المفاتيح إلى الحقل.
        textBox.Dispatcher.BeginInvoke(new System.Action(() =>
        {
            textBox.Focus();
            System.Windows.Input.Keyboard.Focus(textBox);
        }), DispatcherPriority.Input);
    }

    private void MoreButton_Click(object sender, RoutedEventArgs e)
    {
        // The button's XAML ContextMenu must exist even for folder rows, or the pattern fails and
        // nothing opens.
        if (sender is not Button { ContextMenu: { } menu } button) return;
        if (button.DataContext is FolderRow row)
        {
            ShowFolderMenu(button, row.Folder);
            return;
        }
        // For task and note rows, the row item is stored on the XAML menu's Tag;
        // ExecuteStatusCommand later reads it from there.
        menu.Tag = button.DataContext;
        menu.PlacementTarget = button;
        menu.IsOpen = true;
    }

    /// <summary>
    /// A folder row's "More" menu, built from the folder's state on each click: move (containers
    /// never move), and for a container its name, colour and icon; then tag colour and favourite.
    /// </summary>
    private void ShowFolderMenu(Button button, Folder folder)
    {
        if (DataContext is not TasksViewModel vm) return;
        // A single-item array, because the folder methods in the view model take a set of ids.
        int[] ids = [folder.Id];
        var menu = new ContextMenu { PlacementTarget = button };
        if (!folder.IsContainer)
        {
            // The folder's own subtree is left out of the picker, since a folder can't move into it.
            var subtree = vm.SubtreeIds(folder.Id);
            menu.Items.Add(FolderMenuItem("نقل إلى مجلد", false, async () =>
            {
                // Only a Folder result moves the folder; a cancel or any other result does
                // nothing.
                if (await DialogHost.Show(new ContainerPickerDialog("نقل المجلد", $"اختر المكان الذي تريد نقل مجلد \"{folder.Name}\" إليه", "نقل",
                    vm.Folders.Where(f => !subtree.Contains(f.Id))), "RootDialog") is Folder target)
                    await vm.MoveFoldersAsync(ids, target.Id);
            }));
        }
        else
        {
            menu.Items.Add(FolderMenuItem("تعديل الحاوية", false, async () =>
            {
                // Editing a container keeps its current IconKind and changes only its name and
                // colour.
                if (await DialogHost.Show(new FolderNameDialog("تعديل الحاوية", "حفظ", folder.Name, currentColor: folder.Color, showColorPicker: true), "RootDialog") is FolderDialogResult result)
                    await vm.UpdateContainerAsync(folder.Id, result.Name, result.Color, folder.IconKind);
            }));
            var icons = new MenuItem { Header = "الأيقونة" };
            // Four fixed icons are offered, and the current one is checked, with a null IconKind
            // counted as Harddisk. Each lambda captures its own kind, because a foreach variable
            // is fresh on every pass.
            foreach (var kind in new[] { PackIconKind.Harddisk, PackIconKind.Home, PackIconKind.FolderOutline, PackIconKind.Star })
                icons.Items.Add(FolderMenuItem(new PackIcon { Kind = kind }, kind.ToString() == (folder.IconKind ?? "Harddisk"),
                    () => vm.UpdateContainerAsync(folder.Id, folder.Name, folder.Color, kind.ToString())));
            menu.Items.Add(icons);
        }
        var tags = new MenuItem { Header = "الوسم" };
        // "No tag" is checked when TagColor is null. Palette entries use ordinal string equality,
        // so a stored hex that differs only in letter case won't show as checked.
        tags.Items.Add(FolderMenuItem("بلا وسم", folder.TagColor == null, () => vm.SetFoldersTagAsync(ids, null)));
        foreach (var (hex, name) in FolderTags.Palette)
            tags.Items.Add(FolderMenuItem(name, hex == folder.TagColor, () => vm.SetFoldersTagAsync(ids, hex)));
        menu.Items.Add(tags);
        // The new favourite value is the opposite of the state when the menu was built.
        menu.Items.Add(FolderMenuItem("مفضّل", folder.IsFavorite, () => vm.SetFoldersFavoriteAsync(ids, !folder.IsFavorite)));
        menu.IsOpen = true;
    }

    /// <summary>
    /// Items are not IsCheckable, so IsChecked only shows a mark and is not flipped by a click; the
    /// menu is rebuilt on the next open anyway.
    /// </summary>
    private static MenuItem FolderMenuItem(object header, bool isChecked, Func<Task> action)
    {
        var item = new MenuItem { Header = header, IsChecked = isChecked };
        item.Click += async (_, _) => await action();
        return item;
    }

    private void MarkNotStarted_Click(object sender, RoutedEventArgs e)
        => ExecuteStatusCommand(sender, vm => vm.MarkNotStartedCommand);

    private void MarkInProgress_Click(object sender, RoutedEventArgs e)
        => ExecuteStatusCommand(sender, vm => vm.MarkInProgressCommand);

    private void MarkCompleted_Click(object sender, RoutedEventArgs e)
        => ExecuteStatusCommand(sender, vm => vm.MarkCompletedCommand);

    /// <summary>
    /// Item.Parent is the ContextMenu only for top-level items, and its Tag was set to the row item
    /// in MoreButton_Click.
    /// </summary>
    private void ExecuteStatusCommand(object sender, Func<TasksViewModel, IRelayCommand> selector)
    {
        // Note rows also show this button. For them the menu Tag fails the pattern and the click
        // does nothing; folder rows get their own menu.
        if (sender is not MenuItem item ||
            item.Parent is not ContextMenu { Tag: TaskItem task }) return;

        if (DataContext is not TasksViewModel vm) return;

        var command = selector(vm);
        if (command.CanExecute(task))
        {
            command.Execute(task);
        }
    }

    private void DragHandle_PreviewMouseLeftButtonDown(object? sender, MouseButtonEventArgs e)
    {
        // Only task and note grips record a candidate; a press on any other grip leaves the drag
        // fields unchanged.
        if (sender is not FrameworkElement grip) return;
        if (grip.DataContext is TaskItem || grip.DataContext is StickyNote)
        {
            _dragCandidate = grip.DataContext;
            _dragStartPoint = e.GetPosition(null);
        }
    }

    private void DragHandle_PreviewMouseMove(object? sender, MouseEventArgs e)
    {
        // Nothing happens without a recorded candidate or while the left button is up.
        if (_dragCandidate is null || e.LeftButton != MouseButtonState.Pressed) return;
        var position = e.GetPosition(null);
        // The drag starts only when the movement reaches the system threshold on at least one
        // axis. For example, with a threshold of 4, a move of 2 px across and 3 px down starts
        // nothing.
        if (Math.Abs(position.X - _dragStartPoint.X) < SystemParameters.MinimumHorizontalDragDistance &&
            Math.Abs(position.Y - _dragStartPoint.Y) < SystemParameters.MinimumVerticalDragDistance)
        {
            return;
        }

        // The candidate is cleared before DoDragDrop, which blocks until the drop finishes. Move
        // events raised during the drag therefore can't start a second drag.
        var candidate = _dragCandidate;
        _dragCandidate = null;
        var dataObject = new DataObject(DragRowFormat, candidate);
        DragDrop.DoDragDrop((DependencyObject)sender!, dataObject, DragDropEffects.Move);
    }

    private async void TasksGrid_Drop(object? sender, DragEventArgs e)
    {
        // إعادة الترتيب اليدوي ممكنة فقط عندما يكون العرض مرتبًا حسب "الترتيب المخصص".
        if (DataContext is not TasksViewModel vm || vm.CurrentSort != TaskSortOption.Manual) return;
        var sourceItem = e.Data.GetData(DragRowFormat);
        if (sourceItem is not (TaskItem or StickyNote)) return;

        // The target row is found by walking up from the element under the drop point. A drop
        // outside any row, or on a folder row, does nothing.
        var targetItem = FindAncestor<DataGridRow>(e.OriginalSource as DependencyObject)?.Item;
        if (targetItem is not (TaskItem or StickyNote)) return;

        await vm.ReorderRowAsync(sourceItem, targetItem);
    }

    private static T? FindAncestor<T>(DependencyObject? element) where T : DependencyObject
    {
        // The starting element itself is tested first, then each parent in turn, until the tree's
        // root gives null.
        while (element is not null)
        {
            if (element is T match) return match;
            element = GetVisualOrLogicalParent(element);
        }
        return null;
    }

    /// <summary>
    /// يجتاز شجرة بصرية ومنطقية معاً ويعيد العنصر المُعرّف ب<c>Tag</c> مساوي للقيمة.
    /// يُستخدم لتحديد عمود/خلية بوضوح حتى عندما يكون النقر فوق شكل شفاف مطلق داخل الخلية.
    /// </summary>
    private static FrameworkElement? FindAncestorWithTag(DependencyObject? element, object tag)
    {
        while (element is not null)
        {
            // Equals compares a string Tag by value, so a Tag set from XAML text matches the
            // string literals used by the callers.
            if (element is FrameworkElement fe && Equals(fe.Tag, tag)) return fe;
            element = GetVisualOrLogicalParent(element);
        }
        return null;
    }

    private static DependencyObject? GetVisualOrLogicalParent(DependencyObject element)
    {
        // VisualTreeHelper.GetParent throws for elements that are not visuals, such as a Run
        // inside a TextBlock. Those elements climb through LogicalTreeHelper instead, which lets a
        // click on text still reach the tagged element or row.
        return element is System.Windows.Media.Visual || element is System.Windows.Media.Media3D.Visual3D
            ? System.Windows.Media.VisualTreeHelper.GetParent(element)
            : System.Windows.LogicalTreeHelper.GetParent(element);
    }
}
