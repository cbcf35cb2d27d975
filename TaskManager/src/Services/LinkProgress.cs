namespace TaskManager.Services;

/// <summary>One progress report while a container is linked to a Windows folder or drive.</summary>
public record LinkProgress(string Phase, int Done, int Total, string? Detail);
