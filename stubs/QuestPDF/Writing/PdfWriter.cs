// Stand-in for QuestPDF, written for this repository because the package is not served here.
// Writes the collected text with PDFsharp: on every page the header lines at the top, the footer
// lines (with the page number filled in) at the bottom, and the content lines in between, wrapped
// at word boundaries and carried onto new pages. Font size, bold, italic, underline and colour are
// kept; nothing else is laid out, and Arabic text is neither shaped nor reordered.
using System.Text.RegularExpressions;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;
using QuestPDF.Fluent;

namespace QuestPDF.Writing;

internal static partial class PdfWriter
{
    // Arial is one of the fonts PDFsharp finds by itself on Windows; elsewhere SystemFontResolver
    // answers every family with the one font file it found.
    private const string FontFamily = "Arial";
    private const double Gap = 6;

    private sealed record Piece(string Text, XFont Font, XBrush Brush, double Width, bool IsSpace);

    private sealed class Line
    {
        public readonly List<Piece> Pieces = new();
        public double Width => Pieces.Sum(p => p.Width);
        public double Height => Pieces.Count == 0 ? 0 : Pieces.Max(p => p.Font.Size) * 1.3;
    }

    [GeneratedRegex(@"\n|[^\S\n]+|\S+")]
    private static partial Regex Tokens();

    public static void Write(IReadOnlyList<PageDescriptor> pages, string filePath)
    {
        SystemFontResolver.EnsureConfigured();
        using var pdf = new PdfDocument();
        var pageNumber = 0;
        foreach (var page in pages)
        {
            var content = Paragraphs(page.ContentNode).ToList();
            var next = 0;
            var pending = new Queue<Line>();
            do
            {
                pageNumber++;
                var pdfPage = pdf.AddPage();
                pdfPage.Width = XUnit.FromPoint(page.PageSize.Width);
                pdfPage.Height = XUnit.FromPoint(page.PageSize.Height);
                using var gfx = XGraphics.FromPdfPage(pdfPage);
                var width = page.PageSize.Width - 2 * page.PageMargin;

                List<Line> Lines(Node node) => Paragraphs(node).SelectMany(p => Wrap(gfx, p, page, pageNumber, width)).ToList();
                var footer = Lines(page.FooterNode);
                var footerTop = page.PageSize.Height - page.PageMargin - footer.Sum(l => l.Height);
                double y = page.PageMargin;
                Lines(page.HeaderNode).ForEach(line => y += DrawLine(gfx, line, page, y) + Gap);

                // Content lines go on until the next one would cross the footer; a page takes at least one.
                var placed = false;
                while (pending.Count > 0 || next < content.Count)
                {
                    if (pending.Count == 0)
                        Wrap(gfx, content[next++], page, pageNumber, width).ForEach(pending.Enqueue);
                    else if (placed && y + pending.Peek().Height > footerTop - Gap)
                        break;
                    else
                    {
                        y += DrawLine(gfx, pending.Dequeue(), page, y);
                        placed = true;
                    }
                }
                footer.ForEach(line => footerTop += DrawLine(gfx, line, page, footerTop));
            }
            while (pending.Count > 0 || next < content.Count);
        }
        pdf.Save(filePath);
    }

    /// <summary>The node's paragraphs in reading order; an inline row becomes one paragraph.</summary>
    private static IEnumerable<List<Run>> Paragraphs(Node node) =>
        node.Runs != null || node.Inline ? [Flatten(node)] : node.Children.SelectMany(Paragraphs);

    private static List<Run> Flatten(Node node)
    {
        if (node.Runs != null) return node.Runs;
        var runs = new List<Run>();
        foreach (var part in node.Children.Select(Flatten))
        {
            if (part.All(r => !r.IsPageNumber && string.IsNullOrWhiteSpace(r.Text))) continue;
            if (runs.Count > 0) runs.Add(new Run { Text = "   " });
            runs.AddRange(part);
        }
        return runs;
    }

    /// <summary>Breaks a paragraph into lines at spaces and at "\n"; blank lines are dropped.</summary>
    private static List<Line> Wrap(XGraphics gfx, List<Run> runs, PageDescriptor page, int pageNumber, double width)
    {
        var lines = new List<Line> { new() };
        foreach (var run in runs)
        {
            var style = (run.Bold ? XFontStyleEx.Bold : 0) | (run.Italic ? XFontStyleEx.Italic : 0)
                | (run.Underline ? XFontStyleEx.Underline : 0);
            var font = new XFont(FontFamily, run.Size ?? page.DefaultFontSize, style);
            var brush = new XSolidBrush(ParseColor(run.Color));
            var text = run.IsPageNumber ? pageNumber.ToString() : run.Text;
            foreach (Match token in Tokens().Matches(text))
            {
                var line = lines[^1];
                var isSpace = string.IsNullOrWhiteSpace(token.Value);
                if (token.Value == "\n")
                    lines.Add(new Line());
                else if (!isSpace || line.Pieces.Count > 0)
                {
                    var pieceWidth = gfx.MeasureString(token.Value, font).Width;
                    if (!isSpace && line.Pieces.Count > 0 && line.Width + pieceWidth > width)
                        lines.Add(line = new Line());
                    line.Pieces.Add(new Piece(token.Value, font, brush, pieceWidth, isSpace));
                }
            }
        }
        foreach (var line in lines)
            while (line.Pieces.Count > 0 && line.Pieces[^1].IsSpace)
                line.Pieces.RemoveAt(line.Pieces.Count - 1);
        return lines.Where(l => l.Pieces.Count > 0).ToList();
    }

    /// <summary>Draws a line at y, right-aligned on a right-to-left page; returns its height.</summary>
    private static double DrawLine(XGraphics gfx, Line line, PageDescriptor page, double y)
    {
        var x = page.RightToLeft
            ? Math.Max(page.PageMargin, page.PageSize.Width - page.PageMargin - line.Width)
            : page.PageMargin;
        foreach (var piece in line.Pieces)
        {
            if (!piece.IsSpace)
                gfx.DrawString(piece.Text, piece.Font, piece.Brush, new XRect(x, y, piece.Width, line.Height), XStringFormats.TopLeft);
            x += piece.Width;
        }
        return line.Height;
    }

    /// <summary>"#RRGGBB" or "#AARRGGBB"; anything else is black.</summary>
    private static XColor ParseColor(string? color)
    {
        var hex = color?.TrimStart('#') ?? "";
        if (hex.Length == 8) hex = hex[2..];
        return hex.Length == 6 && int.TryParse(hex, System.Globalization.NumberStyles.HexNumber, null, out var rgb)
            ? XColor.FromArgb((rgb >> 16) & 0xFF, (rgb >> 8) & 0xFF, rgb & 0xFF)
            : XColors.Black;
    }
}

/// <summary>
/// Sets up PDFsharp's fonts once, unless the application already gave it a resolver: Windows fonts
/// on Windows; elsewhere one TrueType file (and its bold face, if found) from the system font
/// folders answers every family.
/// </summary>
internal sealed class SystemFontResolver : IFontResolver
{
    private static readonly object Gate = new();
    private static bool _configured;
    private readonly string _regular;
    private readonly string? _bold;

    private SystemFontResolver(string regular, string? bold) => (_regular, _bold) = (regular, bold);

    public static void EnsureConfigured()
    {
        lock (Gate)
        {
            if (!_configured && GlobalFontSettings.FontResolver == null)
            {
                if (OperatingSystem.IsWindows())
                    GlobalFontSettings.UseWindowsFontsUnderWindows = true;
                else
                    GlobalFontSettings.FontResolver = Find();
            }
            _configured = true;
        }
    }

    private static SystemFontResolver Find()
    {
        var home = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
        string[] folders = ["/usr/share/fonts", "/usr/local/share/fonts", "/Library/Fonts", "/System/Library/Fonts",
            Path.Combine(home, ".fonts"), Path.Combine(home, ".local/share/fonts")];
        var options = new EnumerationOptions { RecurseSubdirectories = true, IgnoreInaccessible = true, MatchCasing = MatchCasing.CaseInsensitive };
        var files = folders.Where(Directory.Exists)
            .SelectMany(folder => Directory.EnumerateFiles(folder, "*.ttf", options))
            .Order(StringComparer.Ordinal)
            .ToList();
        string? ByName(string name) => files.FirstOrDefault(f => Path.GetFileName(f).Equals(name, StringComparison.OrdinalIgnoreCase));
        foreach (var (regular, bold) in new[] { ("DejaVuSans.ttf", "DejaVuSans-Bold.ttf"), ("LiberationSans-Regular.ttf", "LiberationSans-Bold.ttf") })
            if (ByName(regular) is { } found)
                return new SystemFontResolver(found, ByName(bold));
        return files.Count > 0
            ? new SystemFontResolver(files[0], null)
            : throw new InvalidOperationException("No TrueType font (*.ttf) was found in the system font folders.");
    }

    public FontResolverInfo? ResolveTypeface(string familyName, bool bold, bool italic) =>
        new(bold && _bold != null ? "bold" : "regular", false, italic);

    public byte[]? GetFont(string faceName) => File.ReadAllBytes(faceName == "bold" && _bold != null ? _bold : _regular);
}
