/*
 * MeasureOverride works out the row count from the item count and items per row, publishes extent
 * and viewport through SetScrollInfo, realizes containers for a band of rows around _offsetY, and
 * drops the rest. ArrangeOverride places each live container by its data index, shifted up by the
 * offset. Scroll calls change only _offsetY and invalidate measure, so the band is recomputed on
 * the next layout pass. OnItemsChanged removes containers for removed, replaced or moved items
 * before re-measuring. Horizontal scrolling members are no-ops, and the offset stays 0.
 */
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace TaskManager.Views.Controls;

/// <summary>
/// A wrap panel that generates only the rows currently in (or near) the viewport —
/// the WPF equivalent of a virtualizing grid. Containers outside that band are removed
/// as the user scrolls, so a large item list keeps a small number of live containers
/// instead of one per item. Participates fully in ScrollViewer physical scrolling
/// (IScrollInfo).
/// </summary>
public class VirtualizingWrapPanel : VirtualizingPanel, IScrollInfo
{
    /// <summary>
    /// Both size properties default to 100 and invalidate measure and arrange, so a change re-lays
    /// out all cells.
    /// </summary>
    public static readonly DependencyProperty ItemWidthProperty = DependencyProperty.Register(
        nameof(ItemWidth), typeof(double), typeof(VirtualizingWrapPanel),
        new FrameworkPropertyMetadata(100d, FrameworkPropertyMetadataOptions.AffectsMeasure | FrameworkPropertyMetadataOptions.AffectsArrange));

    public static readonly DependencyProperty ItemHeightProperty = DependencyProperty.Register(
        nameof(ItemHeight), typeof(double), typeof(VirtualizingWrapPanel),
        new FrameworkPropertyMetadata(100d, FrameworkPropertyMetadataOptions.AffectsMeasure | FrameworkPropertyMetadataOptions.AffectsArrange));

    public double ItemWidth
    {
        get => (double)GetValue(ItemWidthProperty);
        set => SetValue(ItemWidthProperty, value);
    }

    public double ItemHeight
    {
        get => (double)GetValue(ItemHeightProperty);
        set => SetValue(ItemHeightProperty, value);
    }

    // Cell width: fixed when ItemWidth is set, otherwise the whole panel width.
    private double CellW(double panelWidth)
    {
        // An infinite or non-positive ItemWidth gives one cell per row spanning the panel; every
        // result is at least 1, so the divisions below never divide by zero.
        if (double.IsInfinity(ItemWidth) || ItemWidth <= 0)
            return Math.Max(1, panelWidth);
        return Math.Max(1, ItemWidth);
    }

    private double CellHeight => Math.Max(1, ItemHeight);

    private ItemsControl? Owner => ItemsControl.GetItemsOwner(this);

    private int ItemCount => Owner?.Items.Count ?? 0;

    /// <summary>
    /// Example: width 350 and ItemWidth 100 give floor(3.5) = 3 items per row; the result is never
    /// below 1, even when one cell is wider than the panel.
    /// </summary>
    private int ItemsPerRow(double width) => Math.Max(1, (int)Math.Floor(width / CellW(width)));

    protected override Size MeasureOverride(Size available)
    {
        var children = InternalChildren;
        var generator = ItemContainerGenerator;

        // Horizontally-infinite constraints (items control hosted in a ScrollViewer)
        // mustn't explode into a single row — keep the allocation small and stable so
        // the scroll extent is sane. With an infinite height the viewport is taken to be
        // the whole extent.
        double w = double.IsInfinity(available.Width)
            ? (double.IsInfinity(ItemWidth) ? 800 : CellW(0) * 4)
            : available.Width;
        // With an infinite width and ItemWidth 100, w becomes 400, so four cells fit per row.
        int itemCount = ItemCount;
        int perRow = ItemsPerRow(w);
        // Ceiling division: 10 items at 3 per row give 4 rows.
        int totalRows = (itemCount + perRow - 1) / perRow;
        var extent = new Size(w, totalRows * CellHeight);
        double viewportH = double.IsInfinity(available.Height) ? extent.Height : available.Height;
        SetScrollInfo(extent, new Size(w, viewportH));

        // An empty list releases every container and skips generation, which would otherwise work
        // with a row range of -1.
        if (itemCount == 0)
        {
            RemoveAllChildren(generator);
            return new Size(w, Math.Min(viewportH, extent.Height));
        }

        // Materialize a band around the visible rows, one extra row on each side.
        int firstRow = Math.Max(0, (int)Math.Floor(_offsetY / CellHeight) - 1);
        int lastRow = Math.Min(totalRows - 1, (int)Math.Ceiling((_offsetY + viewportH) / CellHeight));
        int first = firstRow * perRow;
        int last = Math.Min(itemCount - 1, (lastRow + 1) * perRow - 1);

        // Offset 0 means item `first` is already realized at child Index; otherwise Index is the
        // realized child before it, so new containers go in at Index + 1.
        var startPos = generator.GeneratorPositionFromIndex(first);
        int childIndex = startPos.Offset == 0 ? startPos.Index : startPos.Index + 1;
        // Passing true allows generation to start on a container that is already realized instead
        // of throwing.
        using (generator.StartAt(startPos, GeneratorDirection.Forward, true))
        {
            for (int i = first; i <= last; i++)
            {
                // Already realized items come back with newlyRealized false; they are measured
                // again but not re-added as children.
                if (generator.GenerateNext(out bool newlyRealized) is not UIElement child)
                    break;
                if (newlyRealized)
                {
                    // Children are kept in data order, so child indexes stay aligned with
                    // generator positions, which ArrangeOverride and the cleanup loop rely on.
                    if (childIndex >= InternalChildren.Count) AddInternalChild(child);
                    else InsertInternalChild(childIndex, child);
                    generator.PrepareItemContainer(child);
                }
                child.Measure(new Size(CellW(w), CellHeight));
                childIndex++;
            }
        }

        // Remove whatever fell outside the band (scrolled away).
        for (int ci = InternalChildren.Count - 1; ci >= 0; ci--)
        {
            // The loop walks backwards so removing a child does not shift the indexes of children
            // it has not visited yet.
            var pos = new GeneratorPosition(ci, 0);
            int dataIndex = generator.IndexFromGeneratorPosition(pos);
            if (dataIndex < first || dataIndex > last)
            {
                // The generator and the children collection are trimmed together; removing from
                // only one would break the index mapping between them.
                generator.Remove(pos, 1);
                RemoveInternalChildRange(ci, 1);
            }
        }

        // The desired height never exceeds the viewport, so the hosting ScrollViewer scrolls the
        // rest.
        return new Size(w, Math.Min(viewportH, extent.Height));
    }

    /// <summary>
    /// Used for an empty item list; it removes from the end to keep generator positions and child
    /// indexes matched.
    /// </summary>
    private void RemoveAllChildren(IItemContainerGenerator generator)
    {
        for (int ci = InternalChildren.Count - 1; ci >= 0; ci--)
        {
            generator.Remove(new GeneratorPosition(ci, 0), 1);
            RemoveInternalChildRange(ci, 1);
        }
    }

    protected override Size ArrangeOverride(Size finalSize)
    {
        var generator = ItemContainerGenerator;
        // Items per row must come out the same as in measure, or rows would be laid out
        // differently from how they were realized.
        int perRow = ItemsPerRow(finalSize.Width);
        for (int ci = 0; ci < InternalChildren.Count; ci++)
        {
            var child = InternalChildren[ci];
            int dataIndex = generator.IndexFromGeneratorPosition(new GeneratorPosition(ci, 0));
            // Containers with no data index are skipped.
            if (dataIndex < 0) continue;

            int row = dataIndex / perRow;
            int col = dataIndex % perRow;
            double cellW = CellW(finalSize.Width);
            // Example: data index 7 at 3 per row is row 2, column 1; with CellHeight 100 and
            // offset 150 it is placed at y = 50.
            child.Arrange(new Rect(col * cellW, row * CellHeight - _offsetY, cellW, CellHeight));
        }
        return finalSize;
    }

    protected override void OnItemsChanged(object? sender, ItemsChangedEventArgs args)
    {
        // Add and Reset only trigger a re-measure; generation then fills any gaps in the band.
        if (args.Action is NotifyCollectionChangedAction.Remove
            or NotifyCollectionChangedAction.Replace
            or NotifyCollectionChangedAction.Move)
        {
            // Position.Index addresses the realized child, and ItemUICount is the number of
            // realized containers affected, so only containers that exist are removed.
            RemoveInternalChildRange(args.Position.Index, args.ItemUICount);
        }
        InvalidateMeasure();
    }

    // ---- IScrollInfo (vertical physical scrolling) ----

    private Size _extent;
    private Size _viewport;
    private double _offsetY;

    /// <summary>
    /// Uses the last measured viewport width; index 7 at 3 per row scrolls row 2 into view, and
    /// negative indexes map to row 0.
    /// </summary>
    protected override void BringIndexIntoView(int index)
    {
        int perRow = ItemsPerRow(_viewport.Width);
        ScrollRowIntoView(Math.Max(0, index) / perRow);
    }

    private void ScrollRowIntoView(int row)
    {
        // Scrolls as little as needed: a row above the viewport is aligned to the top, a row below
        // it is aligned to the bottom, and a visible row leaves the offset alone.
        double top = row * CellHeight;
        if (top < _offsetY)
            SetVerticalOffset(top);
        else if (top + CellHeight > _offsetY + _viewport.Height)
            SetVerticalOffset(top + CellHeight - _viewport.Height);
    }

    /// <summary>
    /// The owner is notified only when something actually changed, so a layout pass with an
    /// unchanged size does not trigger another one.
    /// </summary>
    private void SetScrollInfo(Size extent, Size viewport)
    {
        bool changed = extent != _extent || viewport != _viewport;
        _extent = extent;
        _viewport = viewport;

        // Clamp the offset to the new extent (count changes shrink it).
        double clampedY = Math.Max(0, Math.Min(_offsetY, Math.Max(0, extent.Height - viewport.Height)));
        // Differences under 0.01 are treated as equal.
        if (Math.Abs(clampedY - _offsetY) > 0.01)
        {
            _offsetY = clampedY;
            changed = true;
        }
        if (changed)
            ScrollOwner?.InvalidateScrollInfo();
    }

    /// <summary>
    /// The setter stores the value, but nothing in this class reads it.
    /// </summary>
    public bool CanHorizontallyScroll { get; set; }
    public bool CanVerticallyScroll { get; set; } = true;
    public double ExtentWidth => _extent.Width;
    public double ExtentHeight => _extent.Height;
    public double ViewportWidth => _viewport.Width;
    public double ViewportHeight => _viewport.Height;
    public double HorizontalOffset => 0;
    public double VerticalOffset => _offsetY;
    public ScrollViewer? ScrollOwner { get; set; }

    public void SetHorizontalOffset(double offset) { }

    public void SetVerticalOffset(double offset)
    {
        // Clamped to [0, extent - viewport]; for content shorter than the viewport the offset is
        // 0.
        offset = Math.Max(0, Math.Min(offset, Math.Max(0, _extent.Height - _viewport.Height)));
        if (Math.Abs(offset - _offsetY) < 0.01) return;
        _offsetY = offset;
        ScrollOwner?.InvalidateScrollInfo();
        // Re-measuring realizes the band for the new offset, and arrange then shifts the children.
        InvalidateMeasure();
    }

    /// <summary>
    /// Lines move by a fixed 24 units, the mouse wheel by 60 and pages by one viewport height, all
    /// clamped by SetVerticalOffset.
    /// </summary>
    public void LineUp() => SetVerticalOffset(_offsetY - 24);
    public void LineDown() => SetVerticalOffset(_offsetY + 24);
    public void LineLeft() { }
    public void LineRight() { }
    public void PageUp() => SetVerticalOffset(_offsetY - _viewport.Height);
    public void PageDown() => SetVerticalOffset(_offsetY + _viewport.Height);
    public void PageLeft() { }
    public void PageRight() { }
    public void MouseWheelUp() => SetVerticalOffset(_offsetY - 60);
    public void MouseWheelDown() => SetVerticalOffset(_offsetY + 60);
    public void MouseWheelLeft() { }
    public void MouseWheelRight() { }

    /// <summary>
    /// Walks up from the visual to the child directly under this panel and scrolls that child's row
    /// into view; if the visual is not inside the panel, the walk ends at null and nothing scrolls.
    /// The rectangle is returned unchanged.
    /// </summary>
    public Rect MakeVisible(Visual visual, Rect rectangle)
    {
        UIElement? child = visual as UIElement;
        while (child is not null && VisualTreeHelper.GetParent(child) != this)
            child = VisualTreeHelper.GetParent(child) as UIElement;
        if (child is not null)
        {
            int index = ItemContainerGenerator.IndexFromGeneratorPosition(
                new GeneratorPosition(InternalChildren.IndexOf(child), 0));
            if (index >= 0) ScrollRowIntoView(index / ItemsPerRow(_viewport.Width));
        }
        return rectangle;
    }
}
