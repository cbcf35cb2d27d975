using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models;

public enum ExplorerItemKind { Folder, File, Task }

public enum FileCategory { Other, Image, Video, Audio, Pdf, Word, Excel, PowerPoint, Text, Archive, Executable, Code }

/// <summary>One tile of the folder explorer: a folder, a stored file or a task.</summary>
public partial class ExplorerItem : ObservableObject
{
    [ObservableProperty] private ExplorerItemKind _kind;
    [ObservableProperty] private bool _isContainer;
    [ObservableProperty] private string? _color;
    [ObservableProperty] private FolderFile? _file;
    [ObservableProperty] private bool _isCompleted;
    [ObservableProperty] private string? _iconKind;
    [ObservableProperty] private bool _isFavorite;
    [ObservableProperty] private string? _tagColor;
    [ObservableProperty] private bool _isLinked;
    /// <summary>Linked to a Windows path that no longer exists.</summary>
    [ObservableProperty] private bool _isBroken;
    /// <summary>The Folder, FolderFile or TaskItem behind the tile.</summary>
    [ObservableProperty] private object? _source;
}

public static class FileKinds
{
    private static readonly Dictionary<string, FileCategory> ByExtension = new(StringComparer.OrdinalIgnoreCase)
    {
        ["jpg"] = FileCategory.Image, ["jpeg"] = FileCategory.Image, ["png"] = FileCategory.Image,
        ["gif"] = FileCategory.Image, ["bmp"] = FileCategory.Image, ["webp"] = FileCategory.Image,
        ["mp4"] = FileCategory.Video, ["mkv"] = FileCategory.Video, ["avi"] = FileCategory.Video,
        ["mov"] = FileCategory.Video, ["wmv"] = FileCategory.Video,
        ["mp3"] = FileCategory.Audio, ["wav"] = FileCategory.Audio, ["ogg"] = FileCategory.Audio,
        ["m4a"] = FileCategory.Audio, ["flac"] = FileCategory.Audio,
        ["pdf"] = FileCategory.Pdf,
        ["doc"] = FileCategory.Word, ["docx"] = FileCategory.Word,
        ["xls"] = FileCategory.Excel, ["xlsx"] = FileCategory.Excel, ["csv"] = FileCategory.Excel,
        ["ppt"] = FileCategory.PowerPoint, ["pptx"] = FileCategory.PowerPoint,
        ["txt"] = FileCategory.Text, ["md"] = FileCategory.Text, ["rtf"] = FileCategory.Text,
        ["zip"] = FileCategory.Archive, ["rar"] = FileCategory.Archive, ["7z"] = FileCategory.Archive,
        ["exe"] = FileCategory.Executable, ["msi"] = FileCategory.Executable,
        ["cs"] = FileCategory.Code, ["js"] = FileCategory.Code, ["py"] = FileCategory.Code,
        ["html"] = FileCategory.Code, ["css"] = FileCategory.Code, ["json"] = FileCategory.Code,
        ["xml"] = FileCategory.Code
    };

    /// <summary>The category of an extension, with or without its dot.</summary>
    public static FileCategory Of(string extension) =>
        ByExtension.TryGetValue(extension.TrimStart('.'), out var category) ? category : FileCategory.Other;
}

/// <summary>Where the app keeps the files a user adds to folders: one directory per user.</summary>
public static class FileStore
{
    private static readonly string Root = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskManager", "files");

    public static string DirFor(int userId) => Path.Combine(Root, userId.ToString());

    /// <summary>A file linked to a Windows path is read there; any other from the user's store.</summary>
    public static string PathOf(FolderFile file) =>
        !string.IsNullOrEmpty(file.LinkedPath) ? file.LinkedPath : Path.Combine(DirFor(file.UserId), file.StoredName);
}
