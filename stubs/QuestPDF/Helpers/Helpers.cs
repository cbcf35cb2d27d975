// Stand-in for QuestPDF, written for this repository because the package is not served here.
// Page sizes in points (A4, Letter, landscape turn) and plain "#RRGGBB" colour strings.
namespace QuestPDF.Helpers;

public sealed class PageSize
{
    internal PageSize(float width, float height) => (Width, Height) = (width, height);

    internal float Width { get; }
    internal float Height { get; }
}

public static class PageSizes
{
    public static PageSize A4 => new(595.28f, 841.89f);
    public static PageSize Letter => new(612f, 792f);
}

public static class PageSizeExtensions
{
    /// <summary>The same size with the longer side across.</summary>
    public static PageSize Landscape(this PageSize size) =>
        new(Math.Max(size.Width, size.Height), Math.Min(size.Width, size.Height));
}

/// <summary>The few named colours the callers use, as hex strings.</summary>
public static class Colors
{
    public const string White = "#FFFFFF";

    public static class Grey
    {
        public const string Darken1 = "#757575";
        public const string Medium = "#9E9E9E";
        public const string Lighten1 = "#BDBDBD";
        public const string Lighten2 = "#E0E0E0";
        public const string Lighten3 = "#EEEEEE";
    }

    public static class Blue
    {
        public const string Medium = "#2196F3";
    }
}
