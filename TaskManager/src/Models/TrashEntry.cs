namespace TaskManager.Models;

/// <summary>A deleted item kept as JSON in Payload until it is restored or purged.</summary>
public class TrashEntry
{
    public int Id { get; set; }
    public int UserId { get; set; }
    public string Kind { get; set; } = string.Empty;
    public string Title { get; set; } = string.Empty;
    public string Payload { get; set; } = string.Empty;
    public DateTime DeletedAt { get; set; } = DateTime.Now;
}

public static class TrashKinds
{
    /// <summary>The Arabic name of a trash kind; an unknown kind gives a generic one.</summary>
    public static string Label(string kind) => kind switch
    {
        "task" => "مهمة",
        "subtask" => "مهمة فرعية",
        "note" => "ملاحظة",
        "folder" => "مجلد",
        "project" => "مشروع",
        "appointment" => "موعد",
        "conversation" => "محادثة",
        _ => "عنصر"
    };
}
