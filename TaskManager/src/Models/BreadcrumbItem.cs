namespace TaskManager.Models;

/// <summary>
/// One segment of the archive folder breadcrumb, carrying its own ready-to-navigate dropdown options
/// (the immediate children of the folder it labels) so the UI can bind straight to the model.
/// </summary>
public class BreadcrumbItem
{
    public BreadcrumbItem(string label, Folder? folder, bool isLast, IReadOnlyList<Folder> children)
    {
        Label    = label;
        Folder   = folder;
        IsLast   = isLast;
        Children = children;
    }

    public static List<BreadcrumbItem> Build(IEnumerable<Folder> allFolders, Folder? open)
    {
        var folders = allFolders.ToList();
        // ToDictionary throws if two folders share an Id.
        var byId    = folders.ToDictionary(f => f.Id);

        var path    = new List<Folder>();
        var visited = new HashSet<int>();
        // Walks up from the open folder. The visited set stops a parent cycle, and an unknown
        // ParentId ends the path.
        for (var f = open; f != null && visited.Add(f.Id); f = f.ParentId != null && byId.TryGetValue(f.ParentId.Value, out var p) ? p : null)
            path.Insert(0, f);

        // A folder whose parent is missing from the list counts as a root child, so orphans still
        // appear under the root crumb.
        List<Folder> Kids(int? parentId) => folders.Where(f =>
            (f.ParentId != null && byId.ContainsKey(f.ParentId.Value) ? f.ParentId : null) == parentId).ToList();

        // The root crumb is last only when no folder is open. Opening C inside B inside A yields
        // root, A, B, C, with C last.
        var crumbs = new List<BreadcrumbItem> { new("الحاويات", null, path.Count == 0, Kids(null)) };
        for (var i = 0; i < path.Count; i++)
            crumbs.Add(new BreadcrumbItem(path[i].Name, path[i], i == path.Count - 1, Kids(path[i].Id)));
        return crumbs;
    }

    public string Label { get; }
    public Folder? Folder { get; }
    public bool IsLast { get; }
    public IReadOnlyList<Folder> Children { get; }
    public bool HasChildren => Children.Count > 0;
}
