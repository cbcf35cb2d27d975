using System.Collections.ObjectModel;
using System.Windows;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MaterialDesignThemes.Wpf;
using Microsoft.Extensions.DependencyInjection;
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.Views.Dialogs;

namespace TaskManager.ViewModels;

/// <summary>One row of the trash page: the entry's kind by its Arabic name.</summary>
public sealed record TrashRow(int Id, string Kind, string Title, DateTime DeletedAt);

/// <summary>
/// The trash page, newest first, and the count its tab shows. Each action takes a context of its
/// own, so that a restored item isn't left tracked by a shared one.
/// </summary>
public partial class TrashViewModel : ObservableObject
{
    private readonly IServiceProvider _services;

    public ObservableCollection<TrashRow> Entries { get; } = new();

    [ObservableProperty] private int _count;

    public TrashViewModel(IServiceProvider services) => _services = services;

    public async Task LoadAsync()
    {
        using var scope = _services.CreateScope();
        var trash = scope.ServiceProvider.GetRequiredService<TrashService>();
        var entries = await trash.GetAllAsync();
        Count = await trash.CountAsync();
        Entries.Clear();
        foreach (var e in entries) Entries.Add(new TrashRow(e.Id, TrashKinds.Label(e.Kind), e.Title, e.DeletedAt));
    }

    /// <summary>The shell reloads the other pages on TrashService.Restored.</summary>
    [RelayCommand]
    private async Task RestoreAsync(TrashRow row)
    {
        string? refused;
        using (var scope = _services.CreateScope())
            refused = await scope.ServiceProvider.GetRequiredService<TrashService>().RestoreAsync(row.Id);
        if (refused != null) MessageBox.Show(refused, "سلة المحذوفات", MessageBoxButton.OK, MessageBoxImage.Warning);
        await LoadAsync();
    }

    [RelayCommand]
    private async Task DeleteForeverAsync(TrashRow row)
    {
        var confirmed = await DialogHost.Show(new ConfirmDialog("هل تريد حذف \"" + row.Title + "\" نهائيًا؟"), "RootDialog");
        if (confirmed is not true) return;
        using (var scope = _services.CreateScope())
            await scope.ServiceProvider.GetRequiredService<TrashService>().DeleteForeverAsync(row.Id);
        await LoadAsync();
    }

    [RelayCommand]
    private async Task EmptyAsync()
    {
        var confirmed = await DialogHost.Show(new ConfirmDialog("هل تريد إفراغ سلة المحذوفات نهائيًا؟"), "RootDialog");
        if (confirmed is not true) return;
        using (var scope = _services.CreateScope())
            await scope.ServiceProvider.GetRequiredService<TrashService>().EmptyAsync();
        await LoadAsync();
    }
}
