/*
 * Wraps a folder with its subfolder and item counts for list display, and builds an Arabic count
 * label from them.
 */
namespace TaskManager.Models;

public class FolderRow
{
    public Folder Folder { get; }
    public int ItemCount { get; }
    public int SubfolderCount { get; }

    public FolderRow(Folder folder, int itemCount, int subfolderCount)
    {
        Folder = folder;
        ItemCount = itemCount;
        SubfolderCount = subfolderCount;
    }

    public string Name => Folder.Name;
    public string Color => Folder.Color;

    public string CountLabel
    {
        get
        {
            var parts = new List<string>();
            if (SubfolderCount > 0)
                parts.Add(Plural(SubfolderCount, "مجلد واحد", "مجلدان", "مجلدات", "مجلدًا"));
            if (ItemCount > 0)
                parts.Add(Plural(ItemCount, "عنصر واحد", "عنصران", "عناصر", "عنصرًا"));
            // For example, 2 subfolders and 12 items give "مجلدان • 12 عنصرًا". With both counts
            // at zero the label is "فارغ".
            return parts.Count != 0 ? string.Join(" • ", parts) : "فارغ";
        }
    }

    /// <summary>صيغة العدد بالعربية: مفرد، مثنى، جمع (3–10)، وتمييز مفرد لما فوق العشرة.</summary>
    public static string Plural(int n, string one, string two, string few, string many)
    {
        // Counts above ten use the singular "many" form. 1 and 2 have their own words. Every other
        // value, including 0 or negatives, falls to "n few".
        if (n > 10)
            return $"{n} {many}";
        return n switch
        {
            1 => one,
            2 => two,
            _ => $"{n} {few}",
        };
    }

    public Project? Project => null;
    public DateTime? DueDate => null;
}
