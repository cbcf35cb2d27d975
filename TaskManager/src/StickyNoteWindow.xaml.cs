/*
 * Hosts one sticky note in its own window and keeps the shared StickyNote object in step with what
 * the user edits. Typing in the title, text or link boxes restarts a 700 ms debounce timer whose
 * tick calls SaveAsync, while picking a color, folder, project or due time saves at once.
 * SaveAsync turns the rich text box into XAML plus plain text and writes the note through a
 * StickyNoteService taken from a fresh DI scope. Two flags are raised while code rather than the
 * user fills controls, so change handlers skip saving. ApplyRemoteUpdate copies incoming fields
 * under both flags, and closing stores geometry and IsOpen before a last save.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using TaskManager.Models;
using TaskManager.Services;
using Microsoft.Extensions.DependencyInjection;

namespace TaskManager;

public partial class StickyNoteWindow : Window
{
    /// <summary>
    /// The one note instance this window edits; every handler mutates it directly and SaveAsync
    /// persists it as is.
    /// </summary>
    private readonly StickyNote _note;
    private readonly IServiceProvider _serviceProvider;
    private readonly System.Windows.Threading.DispatcherTimer _saveTimer;
    /// <summary>
    /// Raised while code fills the project, folder, date and time pickers so their selection
    /// handlers return without saving.
    /// </summary>
    private bool _isLoadingAttributes;
    /// <summary>
    /// Raised while LoadContent replaces the editor's document so ContentEditor_TextChanged does
    /// not schedule a save for text the user never typed.
    /// </summary>
    private bool _isLoadingContent;

    /// <summary>
    /// Raised after the note has been removed from the store, before the window closes.
    /// </summary>
    public event Action<StickyNote>? NoteDeleted;

    /// <summary>
    /// Restores the window to the note's stored position and size before any control is filled.
    /// </summary>
    public StickyNoteWindow(StickyNote note, IServiceProvider serviceProvider)
    {
        InitializeComponent();
        _note = note;
        _serviceProvider = serviceProvider;

        Left = note.Left;
        Top = note.Top;
        Width = note.Width;
        Height = note.Height;

        _saveTimer = new System.Windows.Threading.DispatcherTimer
        {
            Interval = TimeSpan.FromMilliseconds(700)
        };
        // Stopping first makes the timer a one-shot: each burst of typing yields a single save 700
        // ms after the last restart.
        _saveTimer.Tick += async (_, _) =>
        {
            _saveTimer.Stop();
            await SaveAsync();
        };

        InitializeDueTimePicker();
        BuildColorSwatches();
        BuildLinkColorSwatches();
        UpdateLinkButtonAppearance();
        LoadContent();
        // The bound fields are filled last, once the timer, the pickers and the content are in place,
        // and the change handlers that filling them raises save nothing.
        _isLoadingAttributes = true;
        DataContext = note;
        _isLoadingAttributes = false;
        // Drops any countdown that a change handler started while the bound fields were being
        // filled, so opening a note does not trigger a save.
        _saveTimer.Stop();

        Closing += StickyNoteWindow_Closing;
        StateChanged += (_, _) => UpdateMaximizeIcon();

        // Not awaited: the window shows at once and the project and folder lists fill in when the
        // queries finish; until then both combo boxes have no ItemsSource.
        _ = LoadAttributeOptionsAsync();
    }

    private async Task LoadAttributeOptionsAsync()
    {
        List<Project> projects;
        List<Folder> folders;
        // The scope is disposed before any control is touched, so the services live only for the
        // two queries.
        using (var scope = _serviceProvider.CreateScope())
        {
            projects = await scope.ServiceProvider.GetRequiredService<ProjectService>().GetAllAsync();
            folders = await scope.ServiceProvider.GetRequiredService<FolderService>().GetAllAsync();
        }

        _isLoadingAttributes = true;
        try
        {
            // The leading null slot lets the user pick "no project"; choosing it makes the
            // selection handler store a null ProjectId.
            ProjectComboBox.ItemsSource = new Project[1].Concat(projects);
            FolderComboBox.ItemsSource = new Folder[1].Concat(folders);

            // A note with no project, or one whose project is gone, matches nothing and leaves the
            // box with no selection.
            ProjectComboBox.SelectedItem = projects.FirstOrDefault(p => p.Id == _note.ProjectId);
            FolderComboBox.SelectedItem = folders.FirstOrDefault(f => f.Id == _note.FolderId);
        }
        finally
        {
            _isLoadingAttributes = false;
        }
    }

    private async Task SaveAsync()
    {
        // Covers the whole document, so each save rewrites the complete content rather than a
        // diff.
        var range = new System.Windows.Documents.TextRange(
            ContentEditor.Document.ContentStart,
            ContentEditor.Document.ContentEnd);

        using (var stream = new System.IO.MemoryStream())
        {
            range.Save(stream, System.Windows.DataFormats.Xaml);
            // Stored as a UTF-8 string so LoadContent can turn it back into bytes with the same
            // encoding.
            _note.ContentRichXaml = System.Text.Encoding.UTF8.GetString(stream.ToArray());
        }

        // Keep plain text copy for search/sync compatibility
        _note.Content = range.Text;

        // A new scope per save means each call gets its own service instance and the instance is
        // disposed once the update finishes.
        using var scope = _serviceProvider.CreateScope();
        await scope.ServiceProvider.GetRequiredService<StickyNoteService>().UpdateAsync(_note);
    }

    private void LoadContent()
    {
        _isLoadingContent = true;
        try
        {
            var xaml = _note.ContentRichXaml;
            // An empty or whitespace value returns before the editor is touched, so the current
            // document stays in place.
            if (string.IsNullOrWhiteSpace(xaml)) return;

            using var stream = new System.IO.MemoryStream(
                System.Text.Encoding.UTF8.GetBytes(xaml));

            var doc = new System.Windows.Documents.FlowDocument();
            var range = new System.Windows.Documents.TextRange(doc.ContentStart, doc.ContentEnd);
            range.Load(stream, System.Windows.DataFormats.Xaml);
            // Right-to-left is set on the document before it is assigned, and again on each block
            // below.
            doc.FlowDirection = System.Windows.FlowDirection.RightToLeft;

            // Per-paragraph FlowDirection/TextAlignment isn't reliably preserved on load,
            // so enforce RTL on every block again here.
            foreach (var block in doc.Blocks)
            {
                block.FlowDirection = System.Windows.FlowDirection.RightToLeft;
                if (block is System.Windows.Documents.Paragraph para)
                    para.TextAlignment = System.Windows.TextAlignment.Left;
            }

            // Hyperlinks inside a loaded document carry no handlers, so they are wired up right
            // after it becomes the editor's document.
            ContentEditor.Document = doc;
            RegisterLoadedHyperlinks(doc);
        }
        catch
        {
            // Corrupt or unparseable XAML — fall back to empty editor
        }
        finally
        {
            _isLoadingContent = false;
        }
    }

    /// <summary>
    /// Copies the incoming note's fields into the shared instance and refreshes the controls, with
    /// both loading flags raised so none of the refreshes saves back.
    /// </summary>
    public void ApplyRemoteUpdate(StickyNote updated)
    {
        _isLoadingAttributes = true;
        _isLoadingContent = true;
        try
        {
            _note.Title = updated.Title;
            _note.Color = updated.Color;
            _note.ContentRichXaml = updated.ContentRichXaml;
            _note.Content = updated.Content;
            _note.DueDate = updated.DueDate;
            _note.FolderId = updated.FolderId;
            _note.Folder = updated.Folder;
            _note.ProjectId = updated.ProjectId;
            _note.Project = updated.Project;
            _note.LinkUrl = updated.LinkUrl;
            _note.LinkLabel = updated.LinkLabel;
            _note.LinkColor = updated.LinkColor;

            LoadContent();
            InitializeDueTimePicker();

            // ItemsSource still contains the leading null slot, hence the null-tolerant
            // comparison; if the options have not loaded yet, ItemsSource is null and the
            // selection becomes null.
            ProjectComboBox.SelectedItem = ProjectComboBox.ItemsSource
                ?.Cast<Project>().FirstOrDefault(p => p?.Id == updated.ProjectId);
            FolderComboBox.SelectedItem = FolderComboBox.ItemsSource
                ?.Cast<Folder>().FirstOrDefault(f => f?.Id == updated.FolderId);

            UpdateLinkButtonAppearance();
        }
        finally
        {
            _isLoadingAttributes = false;
            _isLoadingContent = false;
        }
    }

    private void RegisterLoadedHyperlinks(System.Windows.Documents.FlowDocument doc)
    {
        // Only paragraphs at the top level of the document are searched; other block types are
        // passed over.
        foreach (var block in doc.Blocks)
        {
            if (block is System.Windows.Documents.Paragraph para)
                RegisterHyperlinksInInlines(para.Inlines);
        }
    }

    private void RegisterHyperlinksInInlines(System.Collections.Generic.IEnumerable<System.Windows.Documents.Inline> inlines)
    {
        foreach (var inline in inlines)
        {
            // Hyperlink derives from Span, so it must be tested first; otherwise the Span branch
            // would take it and it would get no navigation handler.
            if (inline is System.Windows.Documents.Hyperlink hl)
            {
                hl.RequestNavigate += Hyperlink_RequestNavigate;
                RegisterHyperlinksInInlines(hl.Inlines);
            }
            else if (inline is System.Windows.Documents.Span span)
            {
                RegisterHyperlinksInInlines(span.Inlines);
            }
        }
    }

    /// <summary>
    /// Only absolute http, https and mailto addresses count; relative URIs and every other scheme
    /// are refused.
    /// </summary>
    private static bool IsWebScheme(Uri uri) =>
        uri.IsAbsoluteUri &&
        (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps || uri.Scheme == Uri.UriSchemeMailto);

    private static Uri? ToWebUri(string text)
    {
        var value = text.Trim();
        if (!Uri.TryCreate(value, UriKind.Absolute, out var uri) &&
            !Uri.TryCreate("https://" + value, UriKind.Absolute, out uri))
            return null;
        return IsWebScheme(uri) ? uri : null;
    }

    private void Hyperlink_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
    {
        // The same scheme check gates links typed inline and links loaded from XAML, so only web
        // and mail addresses reach the shell.
        if (e.Uri is null || !IsWebScheme(e.Uri)) return;
        try
        {
            // UseShellExecute hands the address to the system's default handler for that scheme
            // instead of treating it as an executable.
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri)
            {
                UseShellExecute = true
            });
        }
        catch
        {
            // Ignore if URL can't open
        }
    }

    private async Task DeleteAsync()
    {
        using var scope = _serviceProvider.CreateScope();
        await scope.ServiceProvider.GetRequiredService<StickyNoteService>().DeleteAsync(_note.Id);
    }

    // Palette order: Yellow, Red, Pink, Green, Blue, Purple, Orange, Gray
    private static readonly string[] Palette =
        ["#FDE68A", "#FCA5A5", "#FBCFE8", "#BBF7D0", "#BFDBFE", "#DDD6FE", "#FED7AA", "#E5E7EB"];

    // Palette specifically for link button tinting — distinct, readable accent colors
    private static readonly string[] LinkColorPalette =
        ["#2563EB", "#22C55E", "#F59E0B", "#EF4444", "#8B5CF6", "#06B6D4", "#EC4899", "#64748B"];

    /// <summary>
    /// Each swatch's click handler captures its own hex value, sets the note color, closes the
    /// popup and saves without going through the debounce timer.
    /// </summary>
    private void BuildColorSwatches()
    {
        foreach (var hex in Palette)
        {
            var swatch = new System.Windows.Shapes.Ellipse
            {
                Width = 24,
                Height = 24,
                Margin = new Thickness(4),
                Cursor = System.Windows.Input.Cursors.Hand,
                Fill = (SolidColorBrush)new System.Windows.Media.BrushConverter().ConvertFromString(hex)!,
                Stroke = System.Windows.Media.Brushes.White,
                StrokeThickness = 1
            };
            swatch.MouseLeftButtonUp += async (_, _) =>
            {
                _note.Color = hex;
                ColorPopup.IsOpen = false;
                await SaveAsync();
            };
            ColorSwatchList.Items.Add(swatch);
        }
    }

    /// <summary>
    /// Same pattern as the note swatches, but the choice only tints the link button and the popup
    /// stays open.
    /// </summary>
    private void BuildLinkColorSwatches()
    {
        foreach (var hex in LinkColorPalette)
        {
            var swatch = new System.Windows.Shapes.Ellipse
            {
                Width = 20,
                Height = 20,
                Margin = new Thickness(3),
                Cursor = System.Windows.Input.Cursors.Hand,
                Fill = (SolidColorBrush)new System.Windows.Media.BrushConverter().ConvertFromString(hex)!,
                Stroke = System.Windows.Media.Brushes.White,
                StrokeThickness = 1
            };
            swatch.MouseLeftButtonUp += async (_, _) =>
            {
                _note.LinkColor = hex;
                UpdateLinkButtonAppearance();
                await SaveAsync();
            };
            LinkColorSwatchList.Items.Add(swatch);
        }
    }

    /// <summary>Update the link button icon color and tooltip to reflect the currently set link (if any).</summary>
    private void UpdateLinkButtonAppearance()
    {
        // A whitespace-only URL counts as no link, so the icon turns gray and the tooltip falls
        // back to the add prompt.
        bool hasLink = !string.IsNullOrWhiteSpace(_note.LinkUrl);
        LinkIcon.Foreground = hasLink
            ? (SolidColorBrush)new System.Windows.Media.BrushConverter().ConvertFromString(_note.EffectiveLinkColor)!
            : (SolidColorBrush)new System.Windows.Media.BrushConverter().ConvertFromString("#9CA3AF")!;
        LinkButton.ToolTip = hasLink
            ? (string.IsNullOrWhiteSpace(_note.LinkLabel) ? _note.LinkUrl! : $"{_note.LinkLabel} — {_note.LinkUrl}")
            : "إضافة رابط";
    }

    private void LinkButton_Click(object sender, RoutedEventArgs e)
    {
        // With a link set the button opens it; a stored value that ToWebUri rejects makes the
        // click do nothing.
        if (!string.IsNullOrWhiteSpace(_note.LinkUrl))
        {
            // Link already set — open it directly
            try
            {
                var uri = ToWebUri(_note.LinkUrl!);
                if (uri is null) return;
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(uri.AbsoluteUri)
                {
                    UseShellExecute = true
                });
            }
            catch
            {
                // Ignore if URL can't be opened
            }
        }
        else
        {
            // No link yet — open the editing popup
            LinkPopup.IsOpen = true;
            LinkUrlTextBox.Focus();
        }
    }

    private void EditLink_Click(object sender, RoutedEventArgs e)
    {
        LinkPopup.IsOpen = true;
        LinkUrlTextBox.Focus();
    }

    /// <summary>
    /// Clearing all three link fields returns the button to its gray no-link state before the
    /// immediate save.
    /// </summary>
    private async void RemoveLink_Click(object sender, RoutedEventArgs e)
    {
        _note.LinkUrl = null;
        _note.LinkLabel = null;
        _note.LinkColor = null;
        UpdateLinkButtonAppearance();
        await SaveAsync();
    }

    /// <summary>
    /// Refreshes the icon and tooltip on every keystroke but defers the save to the debounce timer.
    /// </summary>
    private void LinkTextBox_TextChanged(object sender, TextChangedEventArgs e)
    {
        UpdateLinkButtonAppearance();
        _saveTimer.Stop();
        _saveTimer.Start();
    }

    private void Header_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
    {
        // Don't drag the window if the user clicked a text field or button inside the header
        if (e.OriginalSource is TextBox or System.Windows.Controls.Primitives.ButtonBase) return;

        if (e.ClickCount == 2)
        {
            ToggleMaximize();
            return;
        }

        // DragMove throws unless the left button is still down, so it is only called while the
        // button is pressed.
        if (e.ButtonState == System.Windows.Input.MouseButtonState.Pressed)
            DragMove();
    }

    private void ColorButton_Click(object sender, RoutedEventArgs e)
    {
        ColorPopup.IsOpen = !ColorPopup.IsOpen;
    }

    private void CloseButton_Click(object sender, RoutedEventArgs e) => Close();

    private void MinimizeButton_Click(object sender, RoutedEventArgs e)
    {
        WindowState = WindowState.Minimized;
    }

    private void MaximizeButton_Click(object sender, RoutedEventArgs e)
    {
        ToggleMaximize();
    }

    /// <summary>Toggle between normal size (the saved position/size) and maximized (fill the screen) — like a normal window's maximize button.</summary>
    private void ToggleMaximize()
    {
        // Going back to Normal restores the window's bounds from before maximizing.
        WindowState = WindowState == WindowState.Maximized ? WindowState.Normal : WindowState.Maximized;
    }

    private void UpdateMaximizeIcon()
    {
        MaximizeIcon.Kind = WindowState == WindowState.Maximized
            ? MaterialDesignThemes.Wpf.PackIconKind.WindowRestore
            : MaterialDesignThemes.Wpf.PackIconKind.WindowMaximize;
    }

    private async void AddButton_Click(object sender, RoutedEventArgs e)
    {
        // Taken from the root provider rather than the scope, because it outlives the scope.
        var windowManager = _serviceProvider.GetRequiredService<StickyNoteWindowManager>();
        using var scope = _serviceProvider.CreateScope();
        var svc = scope.ServiceProvider.GetRequiredService<StickyNoteService>();

        // Offset each new note well to avoid stacking directly on top of existing ones.
        var offset = (windowManager.OpenWindowCount % 8) * 28;
        // The add is awaited inside the scope, and the window opens back on the UI thread.
        var note = await svc.AddAsync("#FDE68A", Left + 30 + offset, Top + 30 + offset, "ملاحظة جديدة");
        windowManager.OpenOrFocus(note);
    }

    private async void DeleteButton_Click(object sender, RoutedEventArgs e)
    {
        var confirm = MessageBox.Show(this,
            "هل تريد حذف هذه الملاحظة نهائيًا؟",
            "حذف الملاحظة",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning);

        if (confirm != MessageBoxResult.Yes) return;

        // Runs in this order: delete from the store, notify listeners, unhook the closing handler
        // and close.
        await DeleteAsync();
        NoteDeleted?.Invoke(_note);
        // Unhooked so that closing does not call SaveAsync and write back the note that was just
        // deleted.
        Closing -= StickyNoteWindow_Closing;
        Close();
    }

    private void TitleTextBox_TextChanged(object sender, TextChangedEventArgs e)
    {
        _saveTimer.Stop();
        _saveTimer.Start();
    }

    private void ContentEditor_TextChanged(object sender, TextChangedEventArgs e)
    {
        // Unlike the title handler, this one checks its flag, because replacing the document
        // raises TextChanged for content that is already stored.
        if (_isLoadingContent) return;
        _saveTimer.Stop();
        _saveTimer.Start();
    }

    // Space/Enter/Tab = word boundary; the just-typed word is already in the document by the
    // time the deferred call runs, so it's safe to retokenize then.
    private void ContentEditor_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
    {
        if (e.Key is System.Windows.Input.Key.Space or System.Windows.Input.Key.Enter or System.Windows.Input.Key.Tab)
        {
            // The detector also gets the navigate handler, so links it creates go through the same
            // scheme check as loaded ones.
            Dispatcher.BeginInvoke(new Action(() =>
                InlineLinkDetector.TryLinkifyBeforeCaret(ContentEditor, Hyperlink_RequestNavigate)),
                System.Windows.Threading.DispatcherPriority.Background);
        }
    }

    private async void FolderComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // Selecting the leading null slot gives a null Folder and clears FolderId.
        if (_isLoadingAttributes) return;
        var selected = FolderComboBox.SelectedItem as Folder;
        _note.Folder = selected;
        _note.FolderId = selected?.Id;
        await SaveAsync();
    }

    private async void ProjectComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_isLoadingAttributes) return;
        var selected = ProjectComboBox.SelectedItem as Project;
        _note.Project = selected;
        _note.ProjectId = selected?.Id;
        await SaveAsync();
    }

    private async void DueDatePicker_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_isLoadingAttributes) return;
        // Clearing the picker clears DueDate.
        _note.DueDate = DueDatePicker.SelectedDate is { } date ? date.Date.Add(GetSelectedDueTime()) : null;
        await SaveAsync();
    }

    /// <summary>Fills the hour/minute/AM-PM pickers from the note's existing due time (defaulting to "now").</summary>
    private void InitializeDueTimePicker()
    {
        // A caller that is loading already, such as ApplyRemoteUpdate, keeps its flag raised.
        var wasLoadingAttributes = _isLoadingAttributes;
        // Setting SelectedItem below raises the time pickers' selection handler, which must not
        // rewrite DueDate.
        _isLoadingAttributes = true;
        try
        {
            DueHourComboBox.ItemsSource = Enumerable.Range(1, 12).ToList();
            DueMinuteComboBox.ItemsSource = Enumerable.Range(0, 60).ToList();
            DuePeriodComboBox.ItemsSource = new[] { "ص", "م" };

            // With no due date the pickers show the current time, but DueDate itself stays null.
            var time = _note.DueDate ?? DateTime.Now;
            // Turns the 24-hour clock into 12-hour form: 00:15 shows as 12 with the morning
            // marker, 13:05 as 1 with the afternoon marker.
            var hour12 = time.Hour % 12;
            DueHourComboBox.SelectedItem = hour12 == 0 ? 12 : hour12;
            DueMinuteComboBox.SelectedItem = time.Minute;
            DuePeriodComboBox.SelectedItem = time.Hour >= 12 ? "م" : "ص";
        }
        finally
        {
            _isLoadingAttributes = wasLoadingAttributes;
        }
    }

    private TimeSpan GetSelectedDueTime()
    {
        // Missing selections fall back to 12, 0 and morning, which resolve to midnight.
        var hour = DueHourComboBox.SelectedItem is int h ? h : 12;
        var minute = DueMinuteComboBox.SelectedItem is int m ? m : 0;
        var isPm = (DuePeriodComboBox.SelectedItem as string) == "م";
        // The modulo makes 12 behave like 0: 12 in the morning gives 0, 12 in the afternoon gives
        // 12, 7 in the afternoon gives 19.
        var hour24 = (hour % 12) + (isPm ? 12 : 0);
        return TimeSpan.FromHours(hour24).Add(TimeSpan.FromMinutes(minute));
    }

    private async void DueTimeComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_isLoadingAttributes) return;
        // All three pickers must hold a value before a time is written.
        if (DueHourComboBox.SelectedItem is not int || DueMinuteComboBox.SelectedItem is not int ||
            DuePeriodComboBox.SelectedItem is not string) return;

        // Changing only the time on a note with no due date sets it for today.
        _note.DueDate = (_note.DueDate ?? DateTime.Today).Date.Add(GetSelectedDueTime());
        await SaveAsync();
    }

    private async void StickyNoteWindow_Closing(object? sender, System.ComponentModel.CancelEventArgs e)
    {
        _saveTimer.Stop();

        // Remember the size/position the user left the window at so it's restored on next open —
        // but don't overwrite the saved size/position if the user deliberately closed while maximized.
        if (WindowState == WindowState.Normal)
        {
            _note.Left = Left;
            _note.Top = Top;
            _note.Width = Width;
            _note.Height = Height;
        }
        // Marked closed before the final save so the stored note records that its window is no
        // longer open.
        _note.IsOpen = false;
        await SaveAsync();
    }
}
