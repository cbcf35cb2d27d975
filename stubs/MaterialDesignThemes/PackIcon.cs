// Stand-in for MaterialDesignThemes written for this repository (the real package is not served
// here): a control that draws the glyph named by Kind, in Foreground, centred and scaled to fit
// its size (16x16 unless set). The path data is Material.Icons' for the MaterialIconKind of the
// same name, in its 24x24 box.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Material.Icons;

namespace MaterialDesignThemes.Wpf;

public class PackIcon : Control
{
    private const double GlyphBox = 24;

    private static readonly Dictionary<PackIconKind, Geometry?> Geometries = new();

    public static readonly DependencyProperty KindProperty = DependencyProperty.Register(
        nameof(Kind), typeof(PackIconKind), typeof(PackIcon),
        new FrameworkPropertyMetadata(default(PackIconKind), FrameworkPropertyMetadataOptions.AffectsRender));

    static PackIcon()
    {
        DefaultStyleKeyProperty.OverrideMetadata(typeof(PackIcon), new FrameworkPropertyMetadata(typeof(PackIcon)));
    }

    public PackIconKind Kind
    {
        get => (PackIconKind)GetValue(KindProperty);
        set => SetValue(KindProperty, value);
    }

    protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
    {
        base.OnPropertyChanged(e);
        if (e.Property == ForegroundProperty || e.Property == BackgroundProperty || e.Property == FlowDirectionProperty)
            InvalidateVisual();
    }

    protected override void OnRender(DrawingContext drawingContext)
    {
        double width = ActualWidth, height = ActualHeight;
        if (width <= 0 || height <= 0)
            return;
        // The whole box takes clicks, not only the glyph's strokes.
        drawingContext.DrawRectangle(Background ?? Brushes.Transparent, null, new Rect(0, 0, width, height));
        if (GeometryFor(Kind) is not { } geometry)
            return;
        double scale = Math.Min(width, height) / GlyphBox;
        var matrix = Matrix.Identity;
        matrix.Scale(scale, scale);
        matrix.Translate((width - GlyphBox * scale) / 2, (height - GlyphBox * scale) / 2);
        // A right-to-left layout mirrors what is drawn; flip back so the glyph reads as designed.
        if (FlowDirection == FlowDirection.RightToLeft)
            matrix.Append(new Matrix(-1, 0, 0, 1, width, 0));
        drawingContext.PushTransform(new MatrixTransform(matrix));
        drawingContext.DrawGeometry(Foreground, null, geometry);
        drawingContext.Pop();
    }

    private static Geometry? GeometryFor(PackIconKind kind)
    {
        lock (Geometries)
        {
            if (!Geometries.TryGetValue(kind, out var geometry))
            {
                geometry = Enum.IsDefined(kind) && Enum.TryParse(kind.ToString(), out MaterialIconKind iconKind)
                    ? Geometry.Parse(MaterialIconDataProvider.GetData(iconKind))
                    : null;
                geometry?.Freeze();
                Geometries[kind] = geometry;
            }
            return geometry;
        }
    }
}
