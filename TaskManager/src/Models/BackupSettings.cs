namespace TaskManager.Models;

/// <summary>
/// Dates are stored as yyyy-MM-dd strings, so a same-day check is plain equality and ordinal order
/// matches calendar order. Null means never run.
/// </summary>
public class BackupSettings
{
    /// <summary>المجلد الافتراضي هو Documents/TaskManager Backups</summary>
    public string BackupLocation { get; set; } = global::System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "TaskManager Backups");

    /// <summary>تاريخ آخر نسخة احتياطية تلقائية (yyyy-MM-dd)</summary>
    public string? LastAutoBackupDate { get; set; }

    /// <summary>تاريخ آخر عملية صيانة VACUUM (yyyy-MM-dd)</summary>
    public string? LastVacuumDate { get; set; }

    /// <summary>تفعيل النسخ الاحتياطي التلقائي اليومي عند بدء التشغيل</summary>
    public bool AutoBackupEnabled { get; set; } = true;
}
