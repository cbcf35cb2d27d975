namespace TaskManager.Models;

/// <summary>
/// Stable, readable avatar color derived from a person's name — shared by the notes list and the
/// chat bubbles so the same person always gets the same color everywhere.
/// </summary>
public static class AuthorColors
{
    private static readonly string[] Palette = { "#2563EB", "#059669", "#D97706", "#DC2626", "#7C3AED", "#0891B2", "#DB2777" };

    public static string For(string authorName)
    {
        // Deterministic across sessions — unlike string.GetHashCode on .NET Core.
        var hash = 0;
        foreach (var c in authorName)
        {
            // unchecked lets the hash wrap on overflow instead of throwing, so long names still
            // map to a colour.
            unchecked { hash = hash * 31 + c; }
        }
        // Example: "A" gives hash 65, 65 % 7 = 2, so "#D97706".
        return Palette[Math.Abs(hash) % Palette.Length];
    }
}
