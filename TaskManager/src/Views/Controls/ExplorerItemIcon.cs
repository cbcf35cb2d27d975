/*
 * Draws a single icon for an explorer entry. It stacks a base glyph chosen by item kind with
 * corner badges for favourite, tag colour and link state, all in one host grid. Assigning Item
 * subscribes to the item's change notifications, so a change to Item, IconSize or a watched item
 * property calls Rebuild, which clears the grid and redraws everything. For files, a fallback
 * glyph is drawn at once and a shell thumbnail is fetched in the background. The thumbnail
 * replaces only the base layer, and only if the item and size are still the ones it was requested
 * for.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using MaterialDesignThemes.Wpf;
using TaskManager.Models;
using TaskManager.Services;

namespace TaskManager.Views.Controls;

/// <summary>
/// أيقونة عنصر المستعرض: مجلد / مجلد ملفات مخصص لعمل / مهمة / ملف.
/// </summary>
public class ExplorerItemIcon : ContentControl
{
    /// <summary>
    /// Changing Item passes both the old and new values so OnItemChanged can move the change
    /// subscription; the default is null, which draws nothing.
    /// </summary>
    public static readonly DependencyProperty ItemProperty =
        DependencyProperty.Register(nameof(Item), typeof(ExplorerItem), typeof(ExplorerItemIcon),
            new PropertyMetadata(null, (d, e) => ((ExplorerItemIcon)d).OnItemChanged(
                e.OldValue as ExplorerItem, e.NewValue as ExplorerItem)));

    /// <summary>
    /// Defaults to 48. Every derived dimension (glyph, badge, corner radius) scales from this
    /// value, and any change triggers a full Rebuild.
    /// </summary>
    public static readonly DependencyProperty IconSizeProperty =
        DependencyProperty.Register(nameof(IconSize), typeof(double), typeof(ExplorerItemIcon),
            new PropertyMetadata(48.0, (d, _) => ((ExplorerItemIcon)d).Rebuild()));

    public ExplorerItem? Item
    {
        get => (ExplorerItem?)GetValue(ItemProperty);
        set => SetValue(ItemProperty, value);
    }

    public double IconSize
    {
        get => (double)GetValue(IconSizeProperty);
        set => SetValue(IconSizeProperty, value);
    }

    /// <summary>مضيف ثابت؛ طبقات الأيقونة تضاف داخله ليبقى المحتوى ضيفاً واحداً.</summary>
    private readonly Grid _host = new();

    /// <summary>
    /// Hit testing and focus are off so clicks and keyboard focus reach the containing list item
    /// rather than the icon. The host grid is set as Content once and then reused by every rebuild.
    /// </summary>
    public ExplorerItemIcon()
    {
        IsHitTestVisible = false;
        Focusable = false;
        Content = _host;
    }

    /// <summary>
    /// Detaching from the old item stops a replaced item from still redrawing this control; the new
    /// item is attached before the first Rebuild.
    /// </summary>
    private void OnItemChanged(ExplorerItem? oldItem, ExplorerItem? newItem)
    {
        if (oldItem is not null)
        {
            oldItem.PropertyChanged -= Item_PropertyChanged;
        }
        if (newItem is not null)
        {
            newItem.PropertyChanged += Item_PropertyChanged;
        }
        Rebuild();
    }

    /// <summary>
    /// Only the listed property names cause a redraw; any other property change on the item leaves
    /// the current icon as it is.
    /// </summary>
    private void Item_PropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        if (e.PropertyName is "IsFavorite" or "IsLinked" or "IsBroken" or "TagColor" or "IconKind" or "Version" or "Color" or "IsCompleted" or "Source")
        {
            Rebuild();
        }
    }

    /// <summary>
    /// The base glyph always lives at child index 0 and badges come after it, so replacing index 0
    /// swaps the glyph, e.g. fallback for thumbnail, while the badges stay drawn on top.
    /// </summary>
    private void SetIcon(UIElement icon)
    {
        if (_host.Children.Count > 0)
        {
            _host.Children.RemoveAt(0);
        }
        _host.Children.Insert(0, icon);
    }

    private void Rebuild()
    {
        double size = IconSize;

        // Clearing first removes the base layer and all badges, so the code below rebuilds the
        // whole stack from scratch.
        _host.Children.Clear();

        if (Item is null)
        {
            return;
        }

        switch (Item?.Kind)
        {
            // Folders marked as containers get the coloured tile; other folders get the plain
            // folder shape at 0.86 of the width, e.g. 48 x 41.28.
            case ExplorerItemKind.Folder when Item.IsContainer:
                SetIcon(ContainerTile(Item, size));
                break;
            case ExplorerItemKind.Folder:
                SetIcon(new FolderIcon { FolderColor = Item.Color, Width = size, Height = size * 0.86 });
                break;
            // A File item whose File is null matches no case here and falls through to the default
            // link tile.
            case ExplorerItemKind.File when Item.File is { } file:
                ExplorerItem fileItem = Item;
                var fileIcon = new PackIcon
                {
                    Kind = FallbackKind(FileKinds.Of(file.Extension)),
                    Width = size * 0.8,
                    Height = size * 0.8,
                    Foreground = Brush(fileItem.Color)
                };
                SetIcon(fileIcon);
                // The thumbnail load is not awaited. The fallback glyph shows until it finishes,
                // and any failure is swallowed inside SafeThumbnailAsync.
                _ = SafeThumbnailAsync(fileItem, file, size);
                break;
            case ExplorerItemKind.Task:
                ExplorerItem taskItem = Item;
                var taskIcon = new PackIcon
                {
                    Kind = taskItem.IsCompleted ? PackIconKind.CheckCircle : PackIconKind.CircleOutline,
                    Width = size * 0.8,
                    Height = size * 0.8,
                    Foreground = Brush(taskItem.Color)
                };
                SetIcon(taskIcon);
                break;
            // Reached for any kind not handled above. It draws a rounded square in the item's
            // colour with a dim link glyph, at 0.8 of the size with a corner radius of 0.12 of the
            // size.
            default:
                var fallback = new Border
                {
                    Width = size * 0.8,
                    Height = size * 0.8,
                    CornerRadius = new CornerRadius(size * 0.12),
                    Background = Brush(Item!.Color),
                    Child = new PackIcon
                    {
                        Kind = PackIconKind.Link,
                        Width = size * 0.5,
                        Height = size * 0.5,
                        Foreground = new SolidColorBrush(Color.FromArgb(150, 0, 0, 0)),
                        HorizontalAlignment = HorizontalAlignment.Center,
                        VerticalAlignment = VerticalAlignment.Center
                    }
                };
                SetIcon(fallback);
                break;
        }

        // Badges never go below 11 units: size 48 gives 12.48, while size 32 gives 8.32, which is
        // raised to 11.
        double badge = System.Math.Max(11, size * 0.26);
        if (Item.IsFavorite)
        {
            // Favourite star sits at the top-right corner.
            _host.Children.Add(new PackIcon { Kind = PackIconKind.Star, Width = badge, Height = badge,
                Foreground = Brush("#F59E0B"),
                HorizontalAlignment = HorizontalAlignment.Right, VerticalAlignment = VerticalAlignment.Top });
        }
        if (!string.IsNullOrEmpty(Item.TagColor))
        {
            // A corner radius of the full badge on a square 0.9 badges wide makes a round dot,
            // placed bottom-right.
            _host.Children.Add(new Border
            {
                Width = badge * 0.9, Height = badge * 0.9, CornerRadius = new CornerRadius(badge),
                Background = Brush(Item.TagColor), BorderBrush = Brushes.White, BorderThickness = new Thickness(1.5),
                HorizontalAlignment = HorizontalAlignment.Right, VerticalAlignment = VerticalAlignment.Bottom
            });
        }
        if (Item.IsLinked)
        {
            // The link badge sits bottom-left: red with an alert glyph when IsBroken is set,
            // otherwise blue with a link glyph.
            _host.Children.Add(new Border
            {
                Width = badge, Height = badge, CornerRadius = new CornerRadius(badge / 2),
                Background = Brush(Item.IsBroken ? "#DC2626" : "#0EA5E9"),
                HorizontalAlignment = HorizontalAlignment.Left, VerticalAlignment = VerticalAlignment.Bottom,
                Child = new PackIcon { Kind = Item.IsBroken ? PackIconKind.AlertCircle : PackIconKind.Link,
                    Foreground = Brushes.White, Width = badge * 0.7, Height = badge * 0.7,
                    HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center }
            });
        }
    }

    /// <summary>بلاطة المجلد المخصص لعمل تقنية: قرص التخزين (أو الأيقونة المختارة) على بلاطة ملونة.</summary>
    private static UIElement ContainerTile(ExplorerItem container, double size)
    {
        // A null IconKind is treated as "Harddisk", and any name that does not parse as a
        // PackIconKind also falls back to Harddisk.
        PackIconKind glyph = System.Enum.TryParse(container.IconKind ?? "Harddisk", out PackIconKind kind)
            ? kind : PackIconKind.Harddisk;
        // Layers draw in order: coloured base, a white sheen fading to transparent from top to
        // bottom, the glyph near the top, then a light bar near the bottom edge. The tile is 0.78
        // as tall as wide, e.g. 48 x 37.44.
        var tile = new Grid { Width = size, Height = size * 0.78 };
        // قاعدة ملونة ولمعة علوية خفيفة لإعطاء عمق.
        tile.Children.Add(new Border
        {
            CornerRadius = new CornerRadius(size * 0.16),
            Background = Brush(container.Color)
        });
        tile.Children.Add(new Border
        {
            CornerRadius = new CornerRadius(size * 0.16),
            Background = new LinearGradientBrush(
                Color.FromArgb(85, 255, 255, 255), Color.FromArgb(0, 255, 255, 255), 90)
        });
        tile.Children.Add(new PackIcon
        {
            Kind = glyph,
            Width = size * 0.46,
            Height = size * 0.46,
            Foreground = Brushes.White,
            HorizontalAlignment = HorizontalAlignment.Center,
            VerticalAlignment = VerticalAlignment.Top,
            Margin = new Thickness(0, size * 0.1, 0, 0)
        });
        // شريط الأقراص السفلي.
        tile.Children.Add(new Border
        {
            Height = System.Math.Max(3, size * 0.05),
            CornerRadius = new CornerRadius(size * 0.03),
            Background = new SolidColorBrush(Color.FromArgb(153, 255, 255, 255)),
            Margin = new Thickness(size * 0.16, 0, size * 0.16, size * 0.1),
            VerticalAlignment = VerticalAlignment.Bottom
        });
        return tile;
    }

    /// <summary>يعرض مصغّرة الملف ويتجاهل أي خطأ أثناء جلبها.</summary>
    private async Task SafeThumbnailAsync(ExplorerItem item, FolderFile file, double size)
    {
        try
        {
            // Catching here lets Rebuild discard the task without any exception going unobserved.
            await ShowThumbnailAsync(item, file, size);
        }
        catch (Exception)
        {
            // المصغّرة اختيارية فقط.
        }
    }

    private async Task ShowThumbnailAsync(ExplorerItem item, FolderFile file, double size)
    {
        // The requested pixel size is at least 32 and truncated to an int: size 24 asks for 32,
        // and size 48.7 asks for 48. A null result leaves the fallback glyph in place.
        BitmapSource? bmp = await ShellThumbnails.GetAsync(FileStore.PathOf(file), (int)System.Math.Max(size, 32));
        if (bmp is null)
        {
            return;
        }
        // The continuation after the await is not guaranteed to be on the UI thread, so the image
        // is applied through the dispatcher when it is not.
        if (!Dispatcher.CheckAccess())
        {
            // خارج خيط الواجهة: تطبيق المصغّرة عبر الـ Dispatcher.
            await Dispatcher.InvokeAsync(() => ApplyThumbnail(item, bmp, size));
            return;
        }
        ApplyThumbnail(item, bmp, size);
    }

    private void ApplyThumbnail(ExplorerItem item, BitmapSource bmp, double size)
    {
        // The thumbnail is dropped if Item was replaced or IconSize changed while it loaded. Both
        // cases already triggered a newer Rebuild, and this stale image would otherwise overwrite
        // it.
        if (!ReferenceEquals(Item, item) || System.Math.Abs(IconSize - size) > 0.01)
        {
            return;
        }
        var image = new Image
        {
            FlowDirection = FlowDirection.LeftToRight, // لا تنعكس في واجهة RTL
            Source = bmp,
            Width = size,
            Height = size,
            Stretch = Stretch.Uniform
        };
        RenderOptions.SetBitmapScalingMode(image, BitmapScalingMode.HighQuality);
        SetIcon(image);
    }

    private static PackIconKind FallbackKind(FileCategory category) => category switch
    {
        FileCategory.Image => PackIconKind.FileImageOutline,
        FileCategory.Video => PackIconKind.FileVideoOutline,
        FileCategory.Audio => PackIconKind.FileMusicOutline,
        FileCategory.Pdf => PackIconKind.FilePdfBox,
        FileCategory.Word => PackIconKind.FileWordOutline,
        FileCategory.Excel => PackIconKind.FileExcelOutline,
        FileCategory.PowerPoint => PackIconKind.FilePowerpointOutline,
        FileCategory.Text => PackIconKind.FileDocumentOutline,
        FileCategory.Archive => PackIconKind.FolderZipOutline,
        FileCategory.Executable => PackIconKind.Application,
        FileCategory.Code => PackIconKind.FileCodeOutline,
        _ => PackIconKind.FileOutline
    };

    /// <summary>
    /// Parses a colour string such as "#F59E0B" into a solid brush; a string that fails with a
    /// FormatException yields gray instead.
    /// </summary>
    private static Brush Brush(string? hex)
    {
        try
        {
            return new SolidColorBrush((Color)ColorConverter.ConvertFromString(hex));
        }
        catch (System.FormatException)
        {
            return Brushes.Gray;
        }
    }
}
