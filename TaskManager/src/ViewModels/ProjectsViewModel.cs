/*
 * Lists projects on the projects tab by merging locally stored projects with those shared through
 * a sync room, and handles adding, editing, deleting and opening them. LoadAsync rebuilds the
 * whole list each time: local rows come first, then room copies are matched by RemoteId or added
 * as room-only rows with Id 0. Add and edit write to ProjectService for local rows, push through
 * PushProjectAsync and then reload, while delete removes its row directly. Sync settings are
 * reloaded from SharedNotesConfigService on each call that needs them.
 */
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using System.Windows.Threading;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MaterialDesignThemes.Wpf;
using TaskManager.Models;
using TaskManager.Services;
using TaskManager.Views.Dialogs;

namespace TaskManager.ViewModels
{
    /// <summary>
    /// Lightweight presentation model for a project, exposing computed progress.
    /// </summary>
    public class ProjectItemViewModel : ObservableObject
    {
        public Project Project { get; }

        public string Name => Project.Name;
        public string? Description => Project.Description;
        public string Color => Project.Color;
        public DateTime? Deadline => Project.Deadline;
        public string OwnerName => Project.OwnerName;
        /// <summary>
        /// Room-only rows are built with Id 0 in LoadAsync and never saved locally; this flag makes
        /// editing and deleting them depend on the room's sharing mode.
        /// </summary>
        public bool IsRemote => Project.Id == 0;

        /// <summary>
        /// Counted once from the project's tasks at construction and never updated, so a row must
        /// be rebuilt to reflect task changes.
        /// </summary>
        public int TaskCount { get; }
        public int CompletedCount { get; }
        /// <summary>
        /// Example: 2 of 3 tasks done gives 66.67, which rounds to 67; an empty project shows 0
        /// instead of dividing by zero.
        /// </summary>
        public double ProgressPercent => TaskCount == 0 ? 0 : Math.Round(CompletedCount * 100.0 / TaskCount);

        public ProjectItemViewModel(Project project)
        {
            Project = project;
            TaskCount = project.Tasks.Count;
            CompletedCount = project.Tasks.Count(t => t.IsCompleted);
        }
    }

    public partial class ProjectsViewModel : ObservableObject
    {
        private readonly ProjectService _projectService;
        private readonly GroupSyncService _groupSyncService;
        private readonly SharedNotesConfigService _syncConfigService;
        private readonly UserSession _session;

        /// <summary>
        /// Used as this user's owner name for pushes and to tell the user's own room projects from
        /// others'; falls back to a fixed name when no user is signed in.
        /// </summary>
        private string OwnName => _session.CurrentUser?.Name ?? "مستخدم";

        public ObservableCollection<ProjectItemViewModel> Projects { get; } = new();
        public List<string> ColorPalette { get; } = new()
        {
            "#3B82F6", "#22C55E", "#F59E0B", "#EF4444", "#8B5CF6", "#06B6D4", "#EC4899", "#64748B"
        };

        [ObservableProperty] private bool _hasNoProjects;

        /// <summary>Asks the shell to show the project's tasks (by its id) on the Tasks tab.</summary>
        public event Action<int>? ProjectTasksRequested;

        public ProjectsViewModel(
            ProjectService projectService,
            GroupSyncService groupSyncService,
            SharedNotesConfigService syncConfigService,
            UserSession session,
            DataSyncEngine syncEngine)
        {
            _projectService = projectService;
            _groupSyncService = groupSyncService;
            _syncConfigService = syncConfigService;
            _session = session;

            // Refresh when sync pulls new data.
            syncEngine.SyncCompleted += () =>
                System.Windows.Application.Current?.Dispatcher.Invoke(async () => await LoadAsync());
        }

        /// <summary>
        /// Clearing first means each call starts from scratch, so repeated reloads never duplicate
        /// rows; the list stays empty while the fetch runs.
        /// </summary>
        public async Task LoadAsync()
        {
            Projects.Clear();
            var local = await _projectService.GetAllAsync();
            foreach (var project in local)
                Projects.Add(new ProjectItemViewModel(project));

            // The room is consulted only when data sync is on and a room code is set; otherwise
            // only local projects appear.
            var config = _syncConfigService.Load();
            if (config.DataSyncEnabled && !string.IsNullOrWhiteSpace(config.RoomCode))
            {
                // A failure anywhere in the fetch or merge is swallowed below, and rows merged
                // before it stay in the list.
                try
                {
                    var remote = await _groupSyncService.GetProjectsAsync(config.RoomCode.Trim());
                    foreach (var dto in remote)
                    {
                        // A room project that matches a listed row by RemoteId overwrites that
                        // row's fields instead of adding a second row.
                        var existing = Projects.FirstOrDefault(p => p.Project.RemoteId == dto.RemoteId);
                        if (existing != null)
                        {
                            GroupSyncService.ApplyTo(dto, existing.Project);
                            // A new item takes the listed one's place, so the row shows the room copy.
                            Projects[Projects.IndexOf(existing)] = new ProjectItemViewModel(existing.Project);
                            // Only rows backed by local storage are saved; a failed save is
                            // ignored and the row still shows the room values.
                            if (existing.Project.Id != 0)
                            {
                                try { await _projectService.UpdateAsync(existing.Project); } catch { }
                            }
                        }
                        else if (dto.OwnerName != OwnName)
                        {
                            // Room projects owned by another user name get an unsaved Project with
                            // Id 0, which makes them remote rows; unmatched room projects under
                            // this user's own name are skipped.
                            var remoteProject = new Project { Id = 0 };
                            GroupSyncService.ApplyTo(dto, remoteProject);
                            Projects.Add(new ProjectItemViewModel(remoteProject));
                        }
                    }
                }
                catch
                {
                    // ignore transient remote errors; local data still shown
                }
            }

            HasNoProjects = Projects.Count == 0;
        }

        private async Task PushProjectAsync(Project project)
        {
            var config = _syncConfigService.Load();
            // Nothing is pushed while sync is off, nor without a room code and a RemoteId. Projects
            // created while sync was off have no RemoteId.
            if (!config.DataSyncEnabled || string.IsNullOrWhiteSpace(config.RoomCode) || string.IsNullOrWhiteSpace(project.RemoteId))
                return;
            try
            {
                // The DTO carries the trimmed room code and this user's name as owner; failures
                // are swallowed, so callers carry on and reload either way.
                await _groupSyncService.PushProjectAsync(
                    GroupSyncService.ToDto(project, config.RoomCode.Trim(), OwnName));
            }
            catch
            {
                // ignore transient sync errors
            }
        }

        [RelayCommand]
        private async Task AddProjectAsync()
        {
            var dialog = new ProjectEditDialog();
            var dialogVm = new ProjectEditDialogViewModel("مشروع جديد", null, ColorPalette);
            dialog.DataContext = dialogVm;

            var result = await DialogHost.Show(dialog, "RootDialog");
            // Goes ahead only when the dialog returned true and the name is non-blank; cancelling
            // or closing creates nothing.
            if (result is bool saved && saved && !string.IsNullOrWhiteSpace(dialogVm.Name))
            {
                var project = new Project();
                dialogVm.ApplyTo(project);
                // The project is stored first. When sync is configured it then gets a fresh GUID
                // RemoteId and this user as owner, and a second UpdateAsync saves these before the
                // push, because PushProjectAsync skips projects without a RemoteId.
                await _projectService.AddAsync(project);

                var config = _syncConfigService.Load();
                if (config.DataSyncEnabled && !string.IsNullOrWhiteSpace(config.RoomCode))
                {
                    project.RemoteId = Guid.NewGuid().ToString();
                    project.OwnerName = OwnName;
                    await _projectService.UpdateAsync(project);
                    await PushProjectAsync(project);
                }

                await LoadAsync();
            }
        }

        [RelayCommand]
        private async Task EditProjectAsync(ProjectItemViewModel item)
        {
            var config = _syncConfigService.Load();
            if (item.IsRemote)
            {
                // Room-only rows are editable only when the room allows editing by all; otherwise
                // the command silently does nothing.
                if (config.SharingMode != TaskSharingMode.EditableByAll) return;
                var dialog = new ProjectEditDialog();
                var dialogVm = new ProjectEditDialogViewModel("تعديل المشروع", item.Project, ColorPalette);
                dialog.DataContext = dialogVm;
                var result = await DialogHost.Show(dialog, "RootDialog");
                if (result is bool saved && saved && !string.IsNullOrWhiteSpace(dialogVm.Name))
                {
                    // Room-only rows have no local record, so the edit goes only to the room, and
                    // the reload rebuilds the row from whatever the room then returns.
                    dialogVm.ApplyTo(item.Project);
                    await PushProjectAsync(item.Project);
                    await LoadAsync();
                }
                return;
            }

            var localDialog = new ProjectEditDialog();
            var localDialogVm = new ProjectEditDialogViewModel("تعديل المشروع", item.Project, ColorPalette);
            localDialog.DataContext = localDialogVm;

            var localResult = await DialogHost.Show(localDialog, "RootDialog");
            if (localResult is bool localSaved && localSaved && !string.IsNullOrWhiteSpace(localDialogVm.Name))
            {
                localDialogVm.ApplyTo(item.Project);
                // Local rows are saved first; the push does nothing for projects without a
                // RemoteId, so purely local projects stay local.
                await _projectService.UpdateAsync(item.Project);
                await PushProjectAsync(item.Project);
                await LoadAsync();
            }
        }

        [RelayCommand]
        private void ShowProjectTasks(ProjectItemViewModel item) => ProjectTasksRequested?.Invoke(item.Project.Id);

        [RelayCommand]
        private async Task DeleteProjectAsync(ProjectItemViewModel item)
        {
            var config = _syncConfigService.Load();
            // The same sharing-mode rule as for editing applies before the confirmation is even
            // shown.
            if (item.IsRemote && config.SharingMode != TaskSharingMode.EditableByAll) return;
            var confirm = await DialogHost.Show(
                new ConfirmDialog($"هل تريد حذف مشروع \"{item.Name}\"؟ لن يتم حذف مهامه، وسيتم فقط إلغاء ربطها بالمشروع."),
                "RootDialog");
            if (!(confirm is bool yes) || !yes)
                return;

            // Only local rows are deleted from storage. The room copy is deleted whenever a
            // RemoteId exists; a failure there is ignored, but a project that lives only in the
            // room then stays listed.
            if (!item.IsRemote)
                await _projectService.DeleteAsync(item.Project.Id);

            if (!string.IsNullOrWhiteSpace(item.Project.RemoteId))
            {
                try { await _groupSyncService.DeleteProjectAsync(item.Project.RemoteId); } catch { if (item.IsRemote) return; }
            }

            // The row is removed directly rather than by reloading, and the empty-state flag is
            // recomputed so it shows once the last project is gone.
            Projects.Remove(item);
            HasNoProjects = Projects.Count == 0;
        }
    }
}
