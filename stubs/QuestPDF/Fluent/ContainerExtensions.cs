// Stand-in for QuestPDF, written for this repository because the package is not served here.
// What can be put in a container. Column, Row, Table and Text add to the collected text; the
// styling and layout calls (alignment, padding, sizes, background, borders, corner radius,
// hyperlink) are accepted and return the container unchanged, and images are skipped.
using QuestPDF.Infrastructure;
using QuestPDF.Writing;

namespace QuestPDF.Fluent;

public static class ContainerExtensions
{
    public static void Column(this IContainer container, Action<ColumnDescriptor> handler) =>
        handler(new ColumnDescriptor(NodeOf(container)));

    public static void Row(this IContainer container, Action<RowDescriptor> handler) =>
        handler(new RowDescriptor(NodeOf(container).Add(new Node { Inline = true })));

    public static void Table(this IContainer container, Action<TableDescriptor> handler)
    {
        var table = NodeOf(container).Add(new Node());
        var descriptor = new TableDescriptor();
        handler(descriptor);
        descriptor.Build(table);
    }

    public static TextBlockDescriptor Text(this IContainer container, string? text)
    {
        var run = new Run { Text = text ?? "" };
        NodeOf(container).Add(new Node { Runs = new List<Run> { run } });
        return new TextBlockDescriptor(run);
    }

    public static void Text(this IContainer container, Action<TextDescriptor> handler)
    {
        var runs = new List<Run>();
        NodeOf(container).Add(new Node { Runs = runs });
        handler(new TextDescriptor(runs));
    }

    public static IContainer Element(this IContainer container, Func<IContainer, IContainer> handler) =>
        handler(container);

    public static void Element(this IContainer container, Action<IContainer> handler) => handler(container);

    /// <summary>Used to tell where the table's rows end.</summary>
    public static ITableCellContainer ColumnSpan(this ITableCellContainer cell, uint columns)
    {
        NodeOf(cell).Span = columns;
        return cell;
    }

    /// <summary>Skipped: images are not written.</summary>
    public static void Image(this IContainer container, byte[] imageData) { }

    private static Node NodeOf(IContainer container) => ((Container)container).Node;

    public static IContainer AlignCenter(this IContainer container) => container;
    public static IContainer AlignLeft(this IContainer container) => container;
    public static IContainer AlignBottom(this IContainer container) => container;
    public static IContainer AlignMiddle(this IContainer container) => container;
    public static IContainer Padding(this IContainer container, float value) => container;
    public static IContainer PaddingTop(this IContainer container, float value) => container;
    public static IContainer PaddingRight(this IContainer container, float value) => container;
    public static IContainer PaddingVertical(this IContainer container, float value) => container;
    public static IContainer PaddingHorizontal(this IContainer container, float value) => container;
    public static IContainer Height(this IContainer container, float value) => container;
    public static IContainer MaxWidth(this IContainer container, float value) => container;
    public static IContainer Background(this IContainer container, string color) => container;
    public static IContainer CornerRadius(this IContainer container, float value) => container;
    public static IContainer BorderRight(this IContainer container, float value) => container;
    public static IContainer BorderColor(this IContainer container, string color) => container;
    public static IContainer Hyperlink(this IContainer container, string url) => container;
}
