// Stand-in for QuestPDF, written for this repository because the package is not served here.
// Document.Create collects the pages' header, content and footer text; GeneratePdf writes it with
// PDFsharp (see Writing/PdfWriter.cs). There is no layout engine and no Arabic shaping.
using QuestPDF.Helpers;
using QuestPDF.Infrastructure;
using QuestPDF.Writing;

namespace QuestPDF.Fluent;

/// <summary>The document is also the container its pages are added to.</summary>
public sealed class Document : IDocument, IDocumentContainer
{
    private Document() { }

    internal List<PageDescriptor> Pages { get; } = new();

    public static Document Create(Action<IDocumentContainer> handler)
    {
        var document = new Document();
        handler(document);
        return document;
    }
}

public sealed class PageDescriptor
{
    internal PageSize PageSize { get; private set; } = PageSizes.A4;
    internal float PageMargin { get; private set; }
    internal bool RightToLeft { get; private set; }
    internal float DefaultFontSize { get; private set; } = 12;
    internal Node HeaderNode { get; } = new();
    internal Node ContentNode { get; } = new();
    internal Node FooterNode { get; } = new();

    public void Size(PageSize size) => PageSize = size;
    public void Margin(float value) => PageMargin = value;

    /// <summary>Lines are then aligned to the right edge; the text itself is not reordered or shaped.</summary>
    public void ContentFromRightToLeft() => RightToLeft = true;

    public void DefaultTextStyle(Func<TextStyle, TextStyle> handler) =>
        DefaultFontSize = handler(new TextStyle()).Size;

    public IContainer Header() => new Container(HeaderNode);
    public IContainer Content() => new Container(ContentNode);
    public IContainer Footer() => new Container(FooterNode);
}

public static class DocumentExtensions
{
    public static void Page(this IDocumentContainer container, Action<PageDescriptor> handler)
    {
        var page = new PageDescriptor();
        handler(page);
        ((Document)container).Pages.Add(page);
    }

    public static void GeneratePdf(this IDocument document, string filePath) =>
        PdfWriter.Write(((Document)document).Pages, filePath);
}
