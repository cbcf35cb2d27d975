using System.Windows;
using TaskManager.Services;
using TaskManager.ViewModels;

namespace TaskManager;

public partial class MainWindow : Window
{
    private readonly MainViewModel _shell;
    private readonly IdleMonitorService _idle;
    private readonly SecuritySettingsService _security;

    public MainWindow(MainViewModel shell, GlobalHotkeyService hotkeys, IdleMonitorService idle, SecuritySettingsService security)
    {
        InitializeComponent();
        DataContext = _shell = shell;
        _idle = idle;
        _security = security;

        // The hotkey needs the window's handle, which exists from SourceInitialized on.
        SourceInitialized += (_, _) => hotkeys.Register(this);
        hotkeys.QuickAddRequested += () =>
        {
            Activate();
            shell.SelectedTabIndex = MainViewModel.TasksTab;
            shell.TasksVm.BeginQuickAddCommand.Execute(null);
        };
        // A PIN set or removed, or other idle minutes, arm the idle lock again at once.
        shell.SettingsVm.SecurityChanged += ArmIdleLock;

        if (security.Load().PinLockEnabled) Lock();
    }

    /// <summary>Opens a task's detail page, for a .tmge marker or another instance's hand-off.</summary>
    public void OpenTask(int taskId)
    {
        var task = _shell.TasksVm.Tasks.FirstOrDefault(t => t.Id == taskId);
        if (task == null) return;
        if (WindowState == WindowState.Minimized) WindowState = WindowState.Normal;
        Activate();
        _shell.TasksVm.OpenTaskDetailCommand.Execute(task);
    }

    private void ArmIdleLock()
    {
        var settings = _security.Load();
        _idle.Configure(settings.PinLockEnabled, settings.IdleLockMinutes, Lock);
    }

    private void Lock()
    {
        PinBox.Clear();
        PinError.Visibility = Visibility.Collapsed;
        PinOverlay.Visibility = Visibility.Visible;
        // Hidden, not just covered, so that no key reaches the controls beneath.
        Host.Visibility = Visibility.Hidden;
        PinBox.Focus();
        _shell.SetPinLocked(true);
    }

    private void Unlock_Click(object sender, RoutedEventArgs e)
    {
        if (!_security.VerifyPin(PinBox.Password))
        {
            PinError.Visibility = Visibility.Visible;
            PinBox.Clear();
            return;
        }
        PinOverlay.Visibility = Visibility.Collapsed;
        Host.Visibility = Visibility.Visible;
        ArmIdleLock();
        _shell.SetPinLocked(false);
    }
}
