/*
 * Turns colour text typed by a user into one of ten fixed hex codes, and turns a hex code back
 * into its Arabic name. Parse tries a six-digit hex code first. It then strips leading Arabic
 * colour words and matches what is left against each choice's aliases. Palette and Describe read
 * the same Choices table.
 */
using System.Text.RegularExpressions;

namespace TaskManager.Models;

public static class FolderColors
{
    /// <summary>
    /// Parse returns the first choice whose alias matches, and Palette keeps this order.
    /// </summary>
    public static readonly (string Hex, string Name, string[] Aliases)[] Choices =
    {
        ("#FFC83D", "أصفر", new[] { "أصفر", "اصفر", "yellow", "gold", "ذهبي" }),
        ("#F97316", "برتقالي", new[] { "برتقالي", "orange" }),
        ("#EF4444", "أحمر", new[] { "أحمر", "احمر", "red" }),
        ("#EC4899", "وردي", new[] { "وردي", "pink" }),
        ("#8B5CF6", "بنفسجي", new[] { "بنفسجي", "أرجواني", "ارجواني", "purple", "violet" }),
        ("#3B82F6", "أزرق", new[] { "أزرق", "ازرق", "blue" }),
        ("#14B8A6", "تركوازي", new[] { "تركوازي", "تركواز", "سماوي", "teal", "turquoise", "cyan" }),
        ("#22C55E", "أخضر", new[] { "أخضر", "اخضر", "green" }),
        ("#94A3B8", "رمادي", new[] { "رمادي", "gray", "grey" }),
        ("#78350F", "بني", new[] { "بني", "brown" }),
    };

    private static readonly Regex HexPattern = new("^#?([0-9a-fA-F]{6})$", RegexOptions.Compiled);

    public static string[] Palette => Choices.Select(c => c.Hex).ToArray();

    /// <summary>يحوّل نص اللون (رمز سداسي أو اسم عربي/إنجليزي) إلى رمز اللون، أو null إن لم يُعرف.</summary>
    public static string? Parse(string? text)
    {
        if (string.IsNullOrWhiteSpace(text))
            return null;

        var value = text.Trim();
        var match = HexPattern.Match(value);
        // The hash is optional and letters are upper-cased, so " ffc83d " becomes "#FFC83D".
        if (match.Success)
            return "#" + match.Groups[1].Value.ToUpperInvariant();

        // Removes a leading Arabic word for colour, with or without the ب prefix, so "اللون
        // الأزرق" becomes "الأزرق".
        value = Regex.Replace(value, "^(ب?اللون|لون)\\s+", string.Empty).Trim();
        // Both the full word and the word without its two-letter article are compared, so "الأزرق"
        // matches the alias "أزرق" and gives "#3B82F6".
        var bare = value.StartsWith("ال") ? value[2..] : value;

        foreach (var choice in Choices)
        {
            if (choice.Aliases.Any(a =>
                    string.Equals(a, value, StringComparison.OrdinalIgnoreCase) ||
                    string.Equals(a, bare, StringComparison.OrdinalIgnoreCase)))
                return choice.Hex;
        }
        return null;
    }

    /// <summary>
    /// An unknown hex gives the default tuple, whose null Name falls back to the input string.
    /// </summary>
    public static string Describe(string hex) =>
        Choices.FirstOrDefault(c => string.Equals(c.Hex, hex, StringComparison.OrdinalIgnoreCase)).Name ?? hex;
}
