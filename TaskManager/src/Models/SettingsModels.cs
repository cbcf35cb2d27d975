namespace TaskManager.Models;

public class SavedLoginData
{
    public string? Email { get; set; }
    /// <summary>Kept encrypted in the file; SavedLoginService decrypts it on load.</summary>
    public string? Password { get; set; }
    public int? AutoLoginUserId { get; set; }
}

public class SecuritySettings
{
    public bool PinLockEnabled { get; set; }
    public string? PinHash { get; set; }
    public string? PinSalt { get; set; }
    /// <summary>Idle minutes before the PIN lock closes the window.</summary>
    public int IdleLockMinutes { get; set; } = 5;
}

/// <summary>The user's choice of what starts with Windows, written to the Run key too.</summary>
public class StartupSettings
{
    public bool AppAutoStart { get; set; }
    public bool WidgetAutoStart { get; set; }
}

public class TaskWidgetSettings
{
    public bool Enabled { get; set; }
    /// <summary>The position of the single widget of older versions, moved into Widgets on load.</summary>
    public double Left { get; set; } = 60;
    public double Top { get; set; } = 60;
    public List<WidgetConfig> Widgets { get; set; } = new();
}

public class WidgetConfig
{
    public string Id { get; set; } = Guid.NewGuid().ToString("N");
    public string Name { get; set; } = "مهامي";
    public double Left { get; set; } = 60;
    public double Top { get; set; } = 60;
}
