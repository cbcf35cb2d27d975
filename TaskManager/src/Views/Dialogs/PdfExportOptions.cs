namespace TaskManager.Views.Dialogs;

/// <summary>اختيارات حوار تصدير PDF.</summary>
public sealed record PdfExportOptions(
    string Title,
    string SizeKey,
    bool Landscape,
    bool IncludeContent,
    bool IncludeProject,
    bool IncludeDueDate,
    bool IncludePriority,
    bool IncludeStatus);
