namespace TaskManager.Services;

/// <summary>
/// The one setting that points every server client (sign-in, account sync, room sharing, rooms,
/// subscriptions, updates) at another address: the environment variable TASKMANAGER_SERVER, e.g.
/// http://127.0.0.1:5080. Unset, each client keeps the address of its own constant.
/// </summary>
public static class ServerAddress
{
    public const string Variable = "TASKMANAGER_SERVER";

    /// <summary>The client's base URL with its scheme, host and port taken from the setting.</summary>
    public static string Resolve(string baseUrl)
    {
        var server = Environment.GetEnvironmentVariable(Variable);
        return string.IsNullOrWhiteSpace(server) ? baseUrl : server.TrimEnd('/') + new Uri(baseUrl).AbsolutePath;
    }
}
