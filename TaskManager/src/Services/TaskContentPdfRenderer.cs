/*
 * Converts stored XAML rich text from task entries into WPF FlowDocuments, then writes those
 * documents into a QuestPDF column. ParseRichContent loads a single XAML string.
 * BuildCombinedDocument merges many entries into one document by moving their blocks across. The
 * text and image helpers examine a document to decide emptiness or to build a short preview. The
 * Render methods go from blocks to paragraphs to inlines, turning images, code-styled and italic
 * paragraphs, bold, colour, links and line breaks into QuestPDF elements.
 */
using System.IO;
using System.Text.Json;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using QuestPDF.Fluent;
using QuestPDF.Helpers;
using QuestPDF.Infrastructure;
using TaskManager.Models;
using WpfImage = System.Windows.Controls.Image;

namespace TaskManager.Services;

public static class TaskContentPdfRenderer
{
    public static FlowDocument? ParseRichContent(string? xaml)
    {
        if (string.IsNullOrWhiteSpace(xaml))
            return null;
        try
        {
            using var stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xaml));
            var document = new FlowDocument();
            var range = new TextRange(document.ContentStart, document.ContentEnd);
            // Load fills the empty document from the stream; malformed XAML throws and lands in
            // the catch, so callers get null rather than a partial document.
            range.Load(stream, DataFormats.Xaml);
            document.FlowDirection = FlowDirection.RightToLeft;
            // Only top-level blocks get right-to-left flow and left alignment here; paragraphs
            // nested inside lists or sections keep whatever they loaded with.
            foreach (Block b in document.Blocks)
            {
                b.FlowDirection = FlowDirection.RightToLeft;
                if (b is Paragraph p) p.TextAlignment = TextAlignment.Left;
            }
            return document;
        }
        catch
        {
            return null;
        }
    }

    public static FlowDocument BuildCombinedDocument(IEnumerable<TaskContentEntry> entries, bool includeAuthorHeaders = false)
    {
        var combined = new FlowDocument { FlowDirection = FlowDirection.RightToLeft };
        // Ordering by CreatedAt makes the combined document read oldest entry first, whatever
        // order the caller passes.
        foreach (var entry in entries.OrderBy(e => e.CreatedAt))
        {
            if (includeAuthorHeaders)
            {
                var header = new Paragraph(
                    new Run($"{entry.AuthorName} — {entry.CreatedAt.ToLocalTime():yyyy-MM-dd HH:mm}"))
                {
                    FontWeight = FontWeights.Bold,
                    Foreground = new SolidColorBrush((System.Windows.Media.Color)ColorConverter.ConvertFromString(AuthorColors.For(entry.AuthorName))!),
                    Margin = new Thickness(0, 12, 0, 4),
                    FlowDirection = FlowDirection.RightToLeft,
                    TextAlignment = TextAlignment.Left
                };
                combined.Blocks.Add(header);
            }
            // An entry with empty or unparsable content adds nothing beyond its header, if headers
            // are on.
            var parsed = ParseRichContent(entry.ContentXaml);
            if (parsed == null) continue;
            // A block can belong to only one document, so it is removed from the parsed one before
            // being added; ToList snapshots the collection so the removal does not disturb the
            // loop.
            foreach (var block in parsed.Blocks.ToList())
            {
                parsed.Blocks.Remove(block);
                combined.Blocks.Add(block);
            }
        }
        return combined;
    }

    /// <summary>
    /// Images carry no text, so a document holding only images still counts as renderable.
    /// </summary>
    public static bool HasRenderableContent(FlowDocument document) =>
        !string.IsNullOrWhiteSpace(GetPlainText(document)) || ContainsImages(document);

    public static string GetPlainText(FlowDocument document) =>
        new TextRange(document.ContentStart, document.ContentEnd).Text.Trim();

    public static string CreateCompactPreview(FlowDocument document, int maximumLength)
    {
        var plainText = GetPlainText(document);
        if (string.IsNullOrWhiteSpace(plainText))
            return ContainsImages(document) ? "يتضمن صوراً" : string.Empty;

        // Splitting on a null separator array splits on any whitespace, which collapses runs of
        // spaces and newlines into single spaces. With maximumLength 10 and 15 characters, the
        // first 9 are kept, trailing spaces are trimmed and "…" is appended. A maximumLength of 0
        // yields just "…".
        var normalized = string.Join(" ", plainText.Split(default(char[]), StringSplitOptions.RemoveEmptyEntries));
        return normalized.Length <= maximumLength
            ? normalized
            : normalized.Substring(0, Math.Max(0, maximumLength - 1)).TrimEnd() + "…";
    }

    public static bool ContainsImages(FlowDocument document) => ContainsImage(document.Blocks);

    /// <summary>
    /// Recurses through list items and sections; block types other than paragraphs, lists and
    /// sections are not searched.
    /// </summary>
    private static bool ContainsImage(BlockCollection blocks)
    {
        foreach (Block block in blocks)
        {
            switch (block)
            {
                case Paragraph paragraph:
                    if (paragraph.Inlines.OfType<InlineUIContainer>().Any(container => container.Child is WpfImage))
                        return true;
                    break;
                case List list:
                    if (list.ListItems.Any(item => ContainsImage(item.Blocks)))
                        return true;
                    break;
                case Section section:
                    if (ContainsImage(section.Blocks))
                        return true;
                    break;
            }
        }
        return false;
    }

    public static void RenderBlockToPdf(ColumnDescriptor column, Block block)
    {
        switch (block)
        {
            case Paragraph para:
                RenderParagraphToPdf(column, para);
                break;
            case List list:
            {
                // Numbering restarts at 1 for each list and advances only for decimal lists. Only
                // paragraph children of an item are rendered, so nested lists inside an item
                // produce no output.
                int itemCounter = 1;
                foreach (ListItem item in list.ListItems)
                {
                    string bullet = list.MarkerStyle == TextMarkerStyle.Decimal ? $"{itemCounter++}. " : "• ";
                    foreach (var childBlock in item.Blocks)
                        if (childBlock is Paragraph p)
                            RenderParagraphToPdf(column, p, prefix: bullet);
                }
                break;
            }
        }
    }

    public static void RenderParagraphToPdf(ColumnDescriptor column, Paragraph paragraph, string prefix = "")
    {
        // Check for inline images first
        foreach (var inline in paragraph.Inlines)
        {
            // Each bitmap image is re-encoded as PNG and emitted as its own item, capped at 300
            // wide. This happens before the text item, so images appear above the paragraph's text
            // wherever they sat inline.
            if (inline is InlineUIContainer { Child: WpfImage { Source: BitmapSource bmpSrc } })
            {
                var encoder = new PngBitmapEncoder();
                encoder.Frames.Add(BitmapFrame.Create(bmpSrc));
                using var ms = new MemoryStream();
                encoder.Save(ms);
                column.Item().MaxWidth(300).Image(ms.ToArray());
                continue;
            }
        }

        // A Consolas font family marks a code paragraph. Otherwise an italic paragraph is treated
        // as a quote, so code takes precedence.
        bool isCode = paragraph.FontFamily?.Source == "Consolas";
        bool isQuote = paragraph.FontStyle == FontStyles.Italic && !isCode;

        column.Item().Element(outer =>
        {
            var inner = isCode
                ? outer.Background(QuestPDF.Helpers.Colors.Grey.Lighten3).Padding(8)
                : isQuote
                    ? outer.BorderRight(3).BorderColor(QuestPDF.Helpers.Colors.Blue.Medium).PaddingRight(10)
                    : outer;

            inner.Text(text =>
            {
                if (prefix.Length > 0) text.Span(prefix);
                // Image containers fall through RenderInlineToPdf's switch with no output, so they
                // are not repeated in the text.
                foreach (var inline in paragraph.Inlines)
                    RenderInlineToPdf(text, inline, isCode, isQuote);
            });
        });
    }

    public static void RenderInlineToPdf(TextDescriptor text, Inline inline, bool isCode, bool isQuote)
    {
        switch (inline)
        {
            // Empty runs are skipped. Italic can come from the quote paragraph, the run itself, or
            // both.
            case Run run when !string.IsNullOrEmpty(run.Text):
                var span = text.Span(run.Text);
                if (isCode) span.FontFamily("Consolas");
                if (isQuote) span.Italic();
                if (run.FontWeight == FontWeights.Bold) span.Bold();
                if (run.FontStyle == FontStyles.Italic) span.Italic();
                if (run.Foreground is SolidColorBrush brush)
                    span.FontColor($"#{brush.Color.R:X2}{brush.Color.G:X2}{brush.Color.B:X2}");
                break;

            case Hyperlink hyperlink:
                // Only direct Run children are written, styled as links; the link target itself
                // does not appear in the PDF.
                foreach (var linkInline in hyperlink.Inlines)
                    if (linkInline is Run linkRun && !string.IsNullOrEmpty(linkRun.Text))
                        text.Span(linkRun.Text).FontColor(QuestPDF.Helpers.Colors.Blue.Medium).Underline();
                break;

            case LineBreak:
                text.Line(string.Empty);
                break;
        }
    }
}
