/*
 * Backs the add/edit project dialog. Its fields start empty with the palette's first color, or as
 * a copy of an existing project, and ApplyTo writes them back only when the caller decides the
 * dialog was saved.
 */
using System.Collections.Generic;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using TaskManager.Models;

namespace TaskManager.ViewModels
{
    public partial class ProjectEditDialogViewModel : ObservableObject
    {
        [ObservableProperty] private string _name = string.Empty;
        [ObservableProperty] private string? _description;
        [ObservableProperty] private DateTime? _deadline;
        [ObservableProperty] private string _color;

        public string DialogTitle { get; }
        public List<string> ColorPalette { get; }

        public ProjectEditDialogViewModel(string dialogTitle, Project? existing, List<string> colorPalette)
        {
            DialogTitle = dialogTitle;
            ColorPalette = colorPalette;
            // The palette must hold at least one entry; an existing project's color replaces this
            // default.
            _color = colorPalette[0];

            if (existing != null)
            {
                Name = existing.Name;
                Description = existing.Description;
                Deadline = existing.Deadline;
                Color = existing.Color;
            }
        }

        [RelayCommand]
        private void SelectColor(string color)
        {
            Color = color;
        }

        public void ApplyTo(Project project)
        {
            project.Name = Name.Trim();
            // The name is trimmed, so "  Site  " becomes "Site"; a blank or whitespace-only
            // description is stored as null rather than as an empty string.
            project.Description = string.IsNullOrWhiteSpace(Description) ? null : Description.Trim();
            project.Deadline = Deadline;
            project.Color = Color;
        }
    }
}
