// Stand-in for MaterialDesignThemes written for this repository (the real package is not served
// here): a ContentControl that shows one dialog at a time as an overlay over its own content.
// Show(content, identifier) opens it on the loaded host with that Identifier and returns a task
// that completes with the value given to Close or to CloseDialogCommand. The dialog lives in the
// host's visual tree, so CloseDialogCommand executed from inside it routes up to the host.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;

namespace MaterialDesignThemes.Wpf;

[TemplatePart(Name = OverlayPartName, Type = typeof(UIElement))]
[TemplatePart(Name = DialogContentPartName, Type = typeof(ContentControl))]
public class DialogHost : ContentControl
{
    private const string OverlayPartName = "PART_Overlay";
    private const string DialogContentPartName = "PART_DialogContent";

    private static readonly List<DialogHost> LoadedHosts = new();

    public static readonly RoutedCommand CloseDialogCommand = new(nameof(CloseDialogCommand), typeof(DialogHost));

    public static readonly DependencyProperty IdentifierProperty = DependencyProperty.Register(
        nameof(Identifier), typeof(object), typeof(DialogHost), new PropertyMetadata(null));

    private UIElement? _overlay;
    private ContentControl? _dialogContent;
    private TaskCompletionSource<object?>? _openDialog;

    static DialogHost()
    {
        DefaultStyleKeyProperty.OverrideMetadata(typeof(DialogHost), new FrameworkPropertyMetadata(typeof(DialogHost)));
    }

    public DialogHost()
    {
        Loaded += (_, _) =>
        {
            lock (LoadedHosts)
            {
                if (!LoadedHosts.Contains(this))
                    LoadedHosts.Add(this);
            }
        };
        Unloaded += (_, _) =>
        {
            lock (LoadedHosts)
                LoadedHosts.Remove(this);
            // Nobody can close a dialog on a host that is gone, so its caller gets null.
            CloseDialog(null);
        };
        CommandBindings.Add(new CommandBinding(CloseDialogCommand, OnCloseDialogExecuted, OnCloseDialogCanExecute));
    }

    public object? Identifier
    {
        get => GetValue(IdentifierProperty);
        set => SetValue(IdentifierProperty, value);
    }

    public static Task<object?> Show(object content, object dialogIdentifier)
    {
        ArgumentNullException.ThrowIfNull(content);
        return FindHost(dialogIdentifier).Open(content);
    }

    public static void Close(object dialogIdentifier) => Close(dialogIdentifier, null);

    public static void Close(object dialogIdentifier, object? parameter)
    {
        var host = FindHost(dialogIdentifier);
        host.VerifyAccess();
        if (host._openDialog is null)
            throw new InvalidOperationException($"The DialogHost '{dialogIdentifier}' has no dialog open.");
        host.CloseDialog(parameter);
    }

    public override void OnApplyTemplate()
    {
        base.OnApplyTemplate();
        _overlay = GetTemplateChild(OverlayPartName) as UIElement;
        _dialogContent = GetTemplateChild(DialogContentPartName) as ContentControl;
    }

    private static DialogHost FindHost(object dialogIdentifier)
    {
        lock (LoadedHosts)
        {
            return LoadedHosts.FirstOrDefault(host => Equals(host.Identifier, dialogIdentifier))
                ?? throw new InvalidOperationException($"No loaded DialogHost has the Identifier '{dialogIdentifier}'.");
        }
    }

    private Task<object?> Open(object content)
    {
        VerifyAccess();
        if (_openDialog is not null)
            throw new InvalidOperationException($"The DialogHost '{Identifier}' already has a dialog open.");
        ApplyTemplate();
        if (_overlay is null || _dialogContent is null)
            throw new InvalidOperationException($"The template of DialogHost '{Identifier}' lacks {OverlayPartName} or {DialogContentPartName}.");

        _openDialog = new TaskCompletionSource<object?>(TaskCreationOptions.RunContinuationsAsynchronously);
        _dialogContent.Content = content;
        _overlay.Visibility = Visibility.Visible;
        // Buttons bound to CloseDialogCommand were asked before they joined the tree; ask again.
        CommandManager.InvalidateRequerySuggested();
        var dialogContent = _dialogContent;
        Dispatcher.BeginInvoke(DispatcherPriority.Loaded, () =>
            dialogContent.MoveFocus(new TraversalRequest(FocusNavigationDirection.First)));
        return _openDialog.Task;
    }

    private void CloseDialog(object? result)
    {
        var openDialog = _openDialog;
        if (openDialog is null)
            return;
        _openDialog = null;
        if (_overlay is not null)
            _overlay.Visibility = Visibility.Collapsed;
        if (_dialogContent is not null)
            _dialogContent.Content = null;
        CommandManager.InvalidateRequerySuggested();
        openDialog.SetResult(result);
    }

    private void OnCloseDialogCanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
        // Left unhandled when nothing is open here, so an outer host may take it.
        if (_openDialog is null)
            return;
        e.CanExecute = true;
        e.Handled = true;
    }

    private void OnCloseDialogExecuted(object sender, ExecutedRoutedEventArgs e)
    {
        if (_openDialog is null)
            return;
        e.Handled = true;
        CloseDialog(e.Parameter);
    }
}
