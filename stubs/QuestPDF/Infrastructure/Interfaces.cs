// Stand-in for QuestPDF, written for this repository because the package is not served here.
// The marker interfaces and the text style that the callers name. The objects behind them are
// internal to this stand-in; nothing here lays anything out.
namespace QuestPDF.Infrastructure;

public interface IDocument { }
public interface IDocumentContainer { }
public interface IContainer { }
public interface ITableCellContainer : IContainer { }

/// <summary>A page's default text style. Only the size is used; the family is accepted and ignored.</summary>
public sealed class TextStyle
{
    internal float Size { get; private init; } = 12;

    public TextStyle FontSize(float size) => new() { Size = size };
    public TextStyle FontFamily(string family) => this;
}
