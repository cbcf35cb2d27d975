/*
 * Observable node of the folder tree. A null folder marks the root, which is shown as "الحاويات".
 * Selecting a node reports it through the Selected callback.
 */
using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;

namespace TaskManager.Models;

public partial class FolderTreeNode : ObservableObject
{
    [ObservableProperty] private Folder? _folder;
    [ObservableProperty] private string _name;
    [ObservableProperty] private string _color;
    [ObservableProperty] private bool _isFavorite;
    [ObservableProperty] private bool _isContainerLike;
    [ObservableProperty] private bool _isExpanded;
    [ObservableProperty] private bool _isSelected;
    [ObservableProperty] private bool _isDropTarget;
    [ObservableProperty] private string _iconKind = "Home";

    public ObservableCollection<FolderTreeNode> Children { get; } = new();

    /// <summary>
    /// Writes the backing fields directly, so no change notifications fire during construction. A
    /// root or container node counts as container-like.
    /// </summary>
    public FolderTreeNode(Folder? folder, FolderTreeNode? parent)
    {
        _folder = folder;
        Parent = parent;
        _name = folder?.Name ?? "الحاويات";
        _color = folder?.Color ?? "#FFC83D";
        _isFavorite = folder?.IsFavorite ?? false;
        _isContainerLike = folder is null || folder.IsContainer;
        // A container uses its own IconKind, or "Harddisk" when that is null. Both the root and
        // plain folders get "Home".
        _iconKind = folder is not null && folder.IsContainer ? folder.IconKind ?? "Harddisk" : "Home";
    }

    public FolderTreeNode? Parent { get; }

    public bool IsRoot => Folder is null;

    public Action<FolderTreeNode>? Selected { get; set; }

    /// <summary>
    /// Refreshes the displayed values from a newer Folder. Parent, Children, expansion and
    /// selection are left unchanged.
    /// </summary>
    public void UpdateFrom(Folder folder)
    {
        Folder = folder;
        Name = folder.Name;
        Color = folder.Color;
        IsFavorite = folder.IsFavorite;
        IsContainerLike = folder.IsContainer;
        IconKind = folder.IsContainer ? folder.IconKind ?? "Harddisk" : "Home";
    }

    /// <summary>
    /// Fires only when the node becomes selected, not when it is deselected. The generated setter
    /// skips values that are already equal, so re-selecting a selected node does not fire again.
    /// </summary>
    partial void OnIsSelectedChanged(bool value)
    {
        if (value)
            Selected?.Invoke(this);
    }
}
