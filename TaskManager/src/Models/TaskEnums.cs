namespace TaskManager.Models;

/// <summary>
/// The numeric values travel in the sync payloads, so their order must stay as it is.
/// </summary>
public enum TaskPriority { Low, Medium, High }

public enum TaskState { NotStarted, InProgress, Completed }

public enum RecurrenceType { None, Daily, Weekly, Monthly }

public enum ReminderSoundType { Default, Bell, Chime, Alert, Digital }

public enum TaskFilter { All, Today, Yesterday, Tomorrow, SpecificDate, ThisWeek, Overdue, InProgress, Completed, Notes }

public enum TaskViewMode { List, Kanban, Calendar, Timeline, Today }

public enum TaskSortOption { Newest, Oldest, Priority, DueDate, Manual }

public enum TimelineViewMode { Day, Week, Month, Year }

public enum SmartPeriod { Today, Week, Month, Year }

/// <summary>
/// How far room members may change each other's items: tasks only under RestrictedEdit, projects
/// only under EditableByAll.
/// </summary>
public enum TaskSharingMode { ReadOnly, RestrictedEdit, EditableByAll }
