// Stand-in for QuestPDF, written for this repository because the package is not served here.
// What the descriptors collect: a tree of nodes holding text runs in reading order. A node is a
// paragraph (Runs), a block whose children are written one under another, or an inline row whose
// children are joined on one line. Sizes, paddings and alignment are not kept.
using QuestPDF.Infrastructure;

namespace QuestPDF.Writing;

internal sealed class Run
{
    public string Text = "";
    public bool IsPageNumber;
    public float? Size;
    public bool Bold, Italic, Underline;
    public string? Color;
}

internal sealed class Node
{
    public readonly List<Node> Children = new();
    public List<Run>? Runs;
    public bool Inline;
    public uint Span = 1;

    public Node Add(Node child) { Children.Add(child); return child; }
}

/// <summary>Every IContainer the callers get; whatever is put in it goes into its node.</summary>
internal sealed class Container(Node node) : ITableCellContainer
{
    public Node Node { get; } = node;
}
