// Stand-in for QuestPDF, written for this repository because the package is not served here.
// Column, row, table and text descriptors. They add nodes and runs in the order they are called;
// widths, spacing and column sizes are accepted and ignored (only the table's column count is used,
// to group its cells into lines).
using QuestPDF.Infrastructure;
using QuestPDF.Writing;

namespace QuestPDF.Fluent;

public sealed class ColumnDescriptor
{
    private readonly Node _node;

    internal ColumnDescriptor(Node node) => _node = node;

    public void Spacing(float value) { }

    public IContainer Item() => new Container(_node.Add(new Node()));
}

/// <summary>A row's items are written on one line.</summary>
public sealed class RowDescriptor
{
    private readonly Node _row;

    internal RowDescriptor(Node row) => _row = row;

    public IContainer ConstantItem(float size) => new Container(_row.Add(new Node()));
    public IContainer RelativeItem() => new Container(_row.Add(new Node()));
    public IContainer AutoItem() => new Container(_row.Add(new Node()));
}

/// <summary>Cells are written one table row per line: header rows first, then the body.</summary>
public sealed class TableDescriptor
{
    internal readonly List<Node> HeaderCells = new();
    internal readonly List<Node> Cells = new();
    internal int ColumnCount;

    internal TableDescriptor() { }

    public void ColumnsDefinition(Action<TableColumnsDefinitionDescriptor> handler) =>
        handler(new TableColumnsDefinitionDescriptor(this));

    public void Header(Action<TableCellDescriptor> handler) => handler(new TableCellDescriptor(HeaderCells));

    public ITableCellContainer Cell() => NewCell(Cells);

    internal static ITableCellContainer NewCell(List<Node> cells)
    {
        var cell = new Node();
        cells.Add(cell);
        return new Container(cell);
    }

    /// <summary>Adds the header cells, then the body cells, to the table's node as rows, by their column spans.</summary>
    internal void Build(Node table)
    {
        Node? row = null;
        uint used = 0;
        foreach (var cell in HeaderCells.Concat(Cells))
        {
            row ??= table.Add(new Node { Inline = true });
            row.Children.Add(cell);
            used += Math.Max(1u, cell.Span);
            if (used >= ColumnCount)
                (row, used) = (null, 0);
        }
    }
}

public sealed class TableColumnsDefinitionDescriptor
{
    private readonly TableDescriptor _table;

    internal TableColumnsDefinitionDescriptor(TableDescriptor table) => _table = table;

    public void ConstantColumn(float width) => _table.ColumnCount++;
    public void RelativeColumn(float size) => _table.ColumnCount++;
}

public sealed class TableCellDescriptor
{
    private readonly List<Node> _cells;

    internal TableCellDescriptor(List<Node> cells) => _cells = cells;

    public ITableCellContainer Cell() => TableDescriptor.NewCell(_cells);
}

/// <summary>A paragraph made of spans.</summary>
public sealed class TextDescriptor
{
    private readonly List<Run> _runs;

    internal TextDescriptor(List<Run> runs) => _runs = runs;

    public TextSpanDescriptor Span(string? text) => new(Add(new Run { Text = text ?? "" }));

    /// <summary>The text followed by a line break.</summary>
    public TextSpanDescriptor Line(string? text) => new(Add(new Run { Text = (text ?? "") + "\n" }));

    /// <summary>Filled in with the number of the page it is written on.</summary>
    public TextPageNumberDescriptor CurrentPageNumber() => new(Add(new Run { IsPageNumber = true }));

    private Run Add(Run run) { _runs.Add(run); return run; }
}

/// <summary>The style of a whole Text(string) paragraph.</summary>
public sealed class TextBlockDescriptor
{
    private readonly Run _run;

    internal TextBlockDescriptor(Run run) => _run = run;

    public TextBlockDescriptor FontSize(float size) => Set(r => r.Size = size);
    public TextBlockDescriptor FontColor(string color) => Set(r => r.Color = color);
    public TextBlockDescriptor Bold() => Set(r => r.Bold = true);

    /// <summary>Written as bold.</summary>
    public TextBlockDescriptor SemiBold() => Set(r => r.Bold = true);

    private TextBlockDescriptor Set(Action<Run> change) { change(_run); return this; }
}

public sealed class TextSpanDescriptor
{
    private readonly Run _run;

    internal TextSpanDescriptor(Run run) => _run = run;

    /// <summary>Accepted and ignored: every run uses the one font the writer found.</summary>
    public TextSpanDescriptor FontFamily(string family) => this;
    public TextSpanDescriptor FontColor(string color) => Set(r => r.Color = color);
    public TextSpanDescriptor Bold() => Set(r => r.Bold = true);
    public TextSpanDescriptor Italic() => Set(r => r.Italic = true);
    public TextSpanDescriptor Underline() => Set(r => r.Underline = true);

    private TextSpanDescriptor Set(Action<Run> change) { change(_run); return this; }
}

public sealed class TextPageNumberDescriptor
{
    private readonly Run _run;

    internal TextPageNumberDescriptor(Run run) => _run = run;

    public TextPageNumberDescriptor FontSize(float size) => Set(r => r.Size = size);
    public TextPageNumberDescriptor FontColor(string color) => Set(r => r.Color = color);

    private TextPageNumberDescriptor Set(Action<Run> change) { change(_run); return this; }
}
