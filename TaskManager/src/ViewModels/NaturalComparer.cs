using System.Runtime.InteropServices;

namespace TaskManager.ViewModels;

/// <summary>
/// Windows Explorer-style "natural" string comparer: embedded numbers are compared by numeric value
/// rather than character-by-character, so "Backup 2" sorts before "Backup 10" and "Invoice-9.pdf"
/// before "Invoice-12.pdf".
/// Case-insensitive, matching Explorer. A plain string.Compare ordinal sort would rank
/// "Backup 10" above "Backup 2".
/// </summary>
internal sealed class NaturalComparer : IComparer<string>
{
    [DllImport("shlwapi.dll", CharSet = CharSet.Unicode)]
    private static extern int StrCmpLogicalW(string x, string y);

    /// <summary>
    /// Nulls are compared as empty strings, so the native call never receives null.
    /// </summary>
    public int Compare(string? x, string? y) => StrCmpLogicalW(x ?? string.Empty, y ?? string.Empty);
}
