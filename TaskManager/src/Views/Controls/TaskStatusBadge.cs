/*
 * Shows a small round badge on an explorer item with an icon and colour for its task's status, and
 * passes that task to a bound command when clicked. Setting Item moves the PropertyChanged
 * subscription from the old item to the new one, then redraws. Later changes to Source,
 * IsCompleted or Color on the item redraw again. Rebuild hides the badge unless the item is of
 * task kind with a TaskItem source; otherwise it picks the icon and colour from the task's status.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using TaskManager.Models;
using MaterialDesignThemes.Wpf;

namespace TaskManager.Views.Controls;

/// <summary>
/// Tečka se stavem úkolu v pravém dolním rohu položky v explorer stromu.
/// Ikona a barva odpovídají stavu úkolu (nový, v řešení, dokončený).
/// Kliknutí na tečku předá úkol příkazu <see cref="Command"/>.
/// </summary>
public class TaskStatusBadge : ContentControl
{
    private readonly PackIcon _icon;
    private readonly Border _dot;

    /// <summary>
    /// The change callback passes both old and new values to OnItemChanged, so the subscription
    /// always follows the current item.
    /// </summary>
    public static readonly DependencyProperty ItemProperty =
        DependencyProperty.Register(nameof(Item), typeof(ExplorerItem), typeof(TaskStatusBadge),
            new PropertyMetadata(null, (d, e) => ((TaskStatusBadge)d).OnItemChanged(
                e.OldValue as ExplorerItem, e.NewValue as ExplorerItem)));

    public ExplorerItem? Item
    {
        get => (ExplorerItem?)GetValue(ItemProperty);
        set => SetValue(ItemProperty, value);
    }

    public static readonly DependencyProperty CommandProperty =
        DependencyProperty.Register(nameof(Command), typeof(ICommand), typeof(TaskStatusBadge));

    public ICommand? Command
    {
        get => (ICommand?)GetValue(CommandProperty);
        set => SetValue(CommandProperty, value);
    }

    public TaskStatusBadge()
    {
        _icon = new PackIcon { Width = 11, Height = 11 };

        Focusable = false;
        HorizontalAlignment = HorizontalAlignment.Right;
        VerticalAlignment = VerticalAlignment.Bottom;
        Margin = new Thickness(0, 0, -2, -2);
        Cursor = Cursors.Hand;
        ToolTip = "تغيير حالة المهمة";
        // The badge starts hidden, and only Rebuild can make it visible.
        Visibility = Visibility.Collapsed;

        _dot = new Border
        {
            Width = 17, Height = 17, CornerRadius = new CornerRadius(9),
            Background = System.Windows.Media.Brushes.White,
            BorderBrush = System.Windows.Media.Brushes.White, BorderThickness = new Thickness(1),
            Child = _icon,
            Effect = new System.Windows.Media.Effects.DropShadowEffect
            {
                BlurRadius = 3, ShadowDepth = 0, Opacity = 0.35
            }
        };
        Content = _dot;

        // klik předá úkol příkazu — nepropaguje se na výběr položky v explorer stromu
        MouseLeftButtonUp += (_, e) =>
        {
            // The click is marked handled before the command check, so it never reaches the tree
            // item, even when there is no command or it cannot execute.
            e.Handled = true;
            if (Item?.Source is TaskItem task && Command?.CanExecute(task) == true)
                Command.Execute(task);
        };
    }

    private void OnItemChanged(ExplorerItem? oldItem, ExplorerItem? newItem)
    {
        // Unsubscribing the replaced item stops its later changes from redrawing this badge.
        if (oldItem != null) oldItem.PropertyChanged -= Item_PropertyChanged;
        if (newItem != null) newItem.PropertyChanged += Item_PropertyChanged;
        Rebuild();
    }

    private void Item_PropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        // Only these three property names cause a redraw; all other notifications are ignored.
        if (e.PropertyName is nameof(ExplorerItem.Source)
            or nameof(ExplorerItem.IsCompleted) or nameof(ExplorerItem.Color))
            Rebuild();
    }

    private void Rebuild()
    {
        // Both tests must pass: an item of Task kind whose Source is null or not a TaskItem still
        // hides the badge.
        if (Item is not { Kind: ExplorerItemKind.Task } || Item.Source is not TaskItem task)
        {
            Visibility = Visibility.Collapsed;
            return;
        }

        Visibility = Visibility.Visible;

        // Any status other than InProgress or Completed gets the blue medium circle.
        var (kind, color) = task.Status switch
        {
            TaskState.InProgress => (PackIconKind.ProgressClock, "#F59E0B"),
            TaskState.Completed => (PackIconKind.CheckCircle, "#22C55E"),
            _ => (PackIconKind.CircleMedium, "#3B82F6"),
        };

        _icon.Kind = kind;
        // The hex string is parsed into a new brush on every rebuild.
        _icon.Foreground = new SolidColorBrush((System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString(color));
    }
}
