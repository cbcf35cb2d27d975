using System.Collections.ObjectModel;

namespace TaskManager.ViewModels;

/// <summary>
/// ObservableCollection that can be repopulated in a single change notification (Reset) instead of one per item.
/// </summary>
public class BulkObservableCollection<T> : ObservableCollection<T>
{
    public void ReplaceAll(IEnumerable<T> items)
    {
        // Throws if called from inside a CollectionChanged handler.
        CheckReentrancy();
        // Writing to Items skips the per-item events, so Count, the indexer and a single Reset are
        // raised by hand below.
        Items.Clear();
        foreach (var item in items) Items.Add(item);
        OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs(nameof(Count)));
        OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs("Item[]"));
        OnCollectionChanged(new System.Collections.Specialized.NotifyCollectionChangedEventArgs(System.Collections.Specialized.NotifyCollectionChangedAction.Reset));
    }
}
