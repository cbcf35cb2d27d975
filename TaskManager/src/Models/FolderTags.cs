/*
 * Eight tag colours, each with an Arabic name. Some hex values differ from FolderColors, for
 * example yellow.
 */
namespace TaskManager.Models;

public static class FolderTags
{
    public static readonly IReadOnlyList<(string Hex, string Name)> Palette = new List<(string Hex, string Name)>
    {
        ("#EF4444", "أحمر"),
        ("#F97316", "برتقالي"),
        ("#EAB308", "أصفر"),
        ("#22C55E", "أخضر"),
        ("#3B82F6", "أزرق"),
        ("#8B5CF6", "بنفسجي"),
        ("#EC4899", "وردي"),
        ("#64748B", "رمادي"),
    };

    /// <summary>
    /// An unmatched hex gives the default tuple, so the result is an empty string.
    /// </summary>
    public static string NameOf(string hex) =>
        Palette.FirstOrDefault(p => string.Equals(p.Hex, hex, StringComparison.OrdinalIgnoreCase)).Name ?? string.Empty;
}
