using MaterialDesignThemes.Wpf;

namespace TaskManager.Views.Dialogs;

/// <summary>عنصر في لوحة الأوامر: أيقونة ووسم ومفتاح العملية.</summary>
public class CommandPaletteAction
{
    public PackIconKind IconKind { get; init; }
    /// <summary>
    /// Key and Label start as empty rather than null when left unset.
    /// </summary>
    public string Key { get; init; } = string.Empty;
    public string Label { get; init; } = string.Empty;
}
