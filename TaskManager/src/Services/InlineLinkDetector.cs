/*
 * Turns a URL the user has just finished typing in a RichTextBox into a clickable Hyperlink styled
 * as a chip. TryLinkifyBeforeCaret reads the paragraph text up to the caret and finds a trailing
 * URL. GetPositionAtTextOffset maps its character offsets back to TextPointers, and that text is
 * then replaced by a Hyperlink wired to the given navigate handler.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Navigation;
using System.Text.RegularExpressions;

namespace TaskManager.Services;

public static class InlineLinkDetector
{
    private static readonly Regex UrlPattern = new(@"(https?://\S+|www\.\S+)$",
        RegexOptions.IgnoreCase | RegexOptions.Compiled);

    public static void TryLinkifyBeforeCaret(RichTextBox editor, RequestNavigateEventHandler onNavigate)
    {
        var paragraph = editor.CaretPosition?.Paragraph;
        if (paragraph == null)
        {
            return;
        }

        var contentStart = paragraph.ContentStart;
        var caret = editor.CaretPosition;
        var range = new TextRange(contentStart, caret);
        var textBefore = range.Text;
        var trimmed = textBefore.TrimEnd(' ', '\t', '\r', '\n');
        // If nothing was trimmed, the text does not end in whitespace, so the word is still being
        // typed and is left alone.
        if (trimmed.Length == textBefore.Length)
        {
            return;
        }

        // The pattern is anchored at the end, so only the last whitespace-free token before the
        // caret is considered.
        var match = UrlPattern.Match(trimmed);
        if (!match.Success)
        {
            return;
        }

        var candidate = match.Value.TrimEnd('.', ',', ';', ':', '!', '?', ')', ']', '}', '"', '\'');
        if (candidate.Length == 0)
        {
            return;
        }

        var uriText = candidate.StartsWith("http://", StringComparison.OrdinalIgnoreCase)
            || candidate.StartsWith("https://", StringComparison.OrdinalIgnoreCase)
                ? candidate
                : "https://" + candidate;

        if (!Uri.TryCreate(uriText, UriKind.Absolute, out var uri))
        {
            return;
        }

        // The candidate starts where the match starts; trimming only shortened its end.
        var matchStartOffset = match.Index;
        var linkStart = GetPositionAtTextOffset(contentStart, matchStartOffset, LogicalDirection.Forward);
        var linkEnd = GetPositionAtTextOffset(contentStart, matchStartOffset + candidate.Length, LogicalDirection.Backward);
        if (linkStart == null || linkEnd == null)
        {
            return;
        }

        // Skip if the candidate is already inside a hyperlink
        if (linkStart.Parent is Hyperlink || (linkStart.Parent as Run)?.Parent is Hyperlink)
        {
            return;
        }

        var linkRange = new TextRange(linkStart, linkEnd);
        // The range must match exactly, otherwise the mapped offsets do not cover the candidate
        // and the text is left untouched.
        if (linkRange.Text != candidate)
        {
            return;
        }

        // Replace the URL text with a Hyperlink element styled as a chip
        linkRange.Text = string.Empty;
        // The constructor inserts the hyperlink at the cleared range's start, so the URL text does
        // not appear twice.
        var hyperlink = new Hyperlink(new Run(candidate), linkRange.Start)
        {
            NavigateUri = uri,
            ToolTip = uriText
        };
        StyleAsChip(hyperlink);
        hyperlink.RequestNavigate += onNavigate;
    }

    /// <summary>
    /// The position <paramref name="offset"/> characters of text after <paramref name="start"/>;
    /// GetPositionAtOffset alone also counts the element tags, such as a run's start.
    /// </summary>
    private static TextPointer? GetPositionAtTextOffset(TextPointer start, int offset, LogicalDirection direction)
    {
        // Skips element tags and subtracts each text run's length from the offset. An offset equal
        // to a run's length resolves to the end of that run, not the start of the next. Returns
        // null when the paragraph has fewer characters than the offset.
        for (var position = start; position != null; position = position.GetNextContextPosition(LogicalDirection.Forward))
        {
            if (position.GetPointerContext(LogicalDirection.Forward) != TextPointerContext.Text)
            {
                continue;
            }

            var length = position.GetTextRunLength(LogicalDirection.Forward);
            if (offset <= length)
            {
                return position.GetPositionAtOffset(offset, direction);
            }

            offset -= length;
        }

        return null;
    }

    public static void StyleAsChip(Hyperlink hyperlink)
    {
        hyperlink.Background = new SolidColorBrush(Color.FromRgb(0xDB, 0xEA, 0xFE));
        hyperlink.Foreground = new SolidColorBrush(Color.FromRgb(0x1D, 0x4E, 0xD8));
        hyperlink.TextDecorations = null;
        hyperlink.FontWeight = FontWeights.Medium;
    }
}
