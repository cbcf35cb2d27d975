using System.Windows;
using System.Windows.Media;

namespace TaskManager.Views.Controls;

/// <summary>
/// A folder shape filled with <see cref="FolderColor"/>: a darker back with a tab, and a front in
/// the colour itself. It draws to its Width and Height; an unknown colour falls back to the
/// default folder yellow.
/// </summary>
public class FolderIcon : FrameworkElement
{
    private const string DefaultColor = "#FFC83D";

    public static readonly DependencyProperty FolderColorProperty =
        DependencyProperty.Register(nameof(FolderColor), typeof(string), typeof(FolderIcon),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

    public string? FolderColor
    {
        get => (string?)GetValue(FolderColorProperty);
        set => SetValue(FolderColorProperty, value);
    }

    protected override void OnRender(DrawingContext dc)
    {
        double w = ActualWidth, h = ActualHeight;
        if (w <= 0 || h <= 0) return;

        var color = ParseColor(FolderColor) ?? (Color)ColorConverter.ConvertFromString(DefaultColor);
        var back = new SolidColorBrush(Color.FromRgb((byte)(color.R * 0.8), (byte)(color.G * 0.8), (byte)(color.B * 0.8)));
        var front = new SolidColorBrush(color);
        back.Freeze();
        front.Freeze();

        var radius = Math.Min(w, h) * 0.08;
        // Tab on the left, then the back panel, then the front panel a little lower.
        dc.DrawRoundedRectangle(back, null, new Rect(0, 0, w * 0.42, h * 0.3), radius, radius);
        dc.DrawRoundedRectangle(back, null, new Rect(0, h * 0.12, w, h * 0.88), radius, radius);
        dc.DrawRoundedRectangle(front, null, new Rect(0, h * 0.26, w, h * 0.74), radius, radius);
    }

    private static Color? ParseColor(string? text)
    {
        if (string.IsNullOrWhiteSpace(text)) return null;
        try
        {
            return (Color)ColorConverter.ConvertFromString(text);
        }
        catch (Exception ex) when (ex is FormatException or NotSupportedException)
        {
            return null;
        }
    }
}
