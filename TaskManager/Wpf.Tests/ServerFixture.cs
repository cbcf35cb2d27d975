using System.Diagnostics;
using System.Net;
using System.Net.Http.Json;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Text.Json.Nodes;
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>The tests that reach a server share one stand-in, started once for them all.</summary>
[CollectionDefinition("Server")]
public class ServerCollection : ICollectionFixture<ServerFixture>;

/// <summary>
/// Starts stubs/TaskServer (built with the tests, same configuration) out of process on a free
/// loopback port, waits until it answers, and points TASKMANAGER_SERVER at it until the
/// collection ends; then kills it. Its state lives as long as the process, so each test uses
/// emails and room codes of its own.
/// </summary>
public sealed class ServerFixture : IDisposable
{
    private readonly Process _process;
    private readonly StringBuilder _output = new();

    public string Address { get; }

    /// <summary>Plain HTTP to the stand-in: "another device", and the /__test/ control routes.</summary>
    public HttpClient Http { get; }

    public ServerFixture()
    {
        var dll = ServerDll();
        Assert.True(File.Exists(dll), "the stand-in server is not built: " + dll);
        Address = "http://127.0.0.1:" + FreePort();
        var host = Environment.ProcessPath is { } p && Path.GetFileNameWithoutExtension(p) == "dotnet"
            ? p
            : Environment.GetEnvironmentVariable("DOTNET_HOST_PATH") ?? "dotnet";
        var start = new ProcessStartInfo(host) { RedirectStandardOutput = true, RedirectStandardError = true };
        foreach (var arg in new[] { dll, "--urls", Address, "--test-routes" }) start.ArgumentList.Add(arg);
        _process = Process.Start(start)!;
        _process.OutputDataReceived += (_, e) => { lock (_output) _output.AppendLine(e.Data); };
        _process.ErrorDataReceived += (_, e) => { lock (_output) _output.AppendLine(e.Data); };
        _process.BeginOutputReadLine();
        _process.BeginErrorReadLine();
        Http = new HttpClient { BaseAddress = new Uri(Address), Timeout = TimeSpan.FromSeconds(15) };
        WaitUntilAnswering();
        Environment.SetEnvironmentVariable(ServerAddress.Variable, Address);
    }

    /// <summary>stubs/TaskServer/bin/&lt;configuration&gt;/net10.0/TaskServer.dll of this clone.</summary>
    private static string ServerDll()
    {
        var dir = new DirectoryInfo(AppContext.BaseDirectory);
        while (dir != null && !File.Exists(Path.Combine(dir.FullName, "TaskManager.slnx"))) dir = dir.Parent;
        Assert.NotNull(dir);
        var configuration = typeof(ServerFixture).Assembly.GetCustomAttribute<AssemblyConfigurationAttribute>()!.Configuration;
        return Path.Combine(dir.FullName, "stubs", "TaskServer", "bin", configuration, "net10.0", "TaskServer.dll");
    }

    private static int FreePort()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }

    private void WaitUntilAnswering()
    {
        var until = DateTime.UtcNow.AddSeconds(60);
        while (true)
        {
            try
            {
                if (Http.GetAsync("/api/taskmanager-app/plans").Result.IsSuccessStatusCode) return;
            }
            catch (AggregateException) { }
            if (_process.HasExited || DateTime.UtcNow > until)
            {
                Dispose();
                lock (_output) Assert.Fail("the stand-in server did not start:\n" + _output);
            }
            Thread.Sleep(200);
        }
    }

    /// <summary>A test-only control route; fails the test unless the stand-in accepts it.</summary>
    public async Task<JsonNode> ControlAsync(string route, object body)
    {
        using var response = await Http.PostAsJsonAsync("/__test/" + route, body);
        Assert.True(response.IsSuccessStatusCode, $"/__test/{route}: {(int)response.StatusCode}");
        return (await response.Content.ReadFromJsonAsync<JsonNode>())!;
    }

    /// <summary>Until disposed, every client points at a closed loopback port, as when the server can't be reached.</summary>
    public IDisposable Offline()
    {
        Environment.SetEnvironmentVariable(ServerAddress.Variable, TestEnvironment.ClosedServer);
        return new Restore(() => Environment.SetEnvironmentVariable(ServerAddress.Variable, Address));
    }

    private sealed class Restore(Action action) : IDisposable
    {
        public void Dispose() => action();
    }

    /// <summary>Registers a new account through the app's AuthService and signs it in, as the sign-in window does.</summary>
    internal static async Task<User> SignUpAsync(AppHarness app, string name, string password = "secret-123")
    {
        var result = await app.Get<AuthService>().RegisterAsync(name, Guid.NewGuid().ToString("N") + "@example.com", password, null);
        Assert.True(result.Success, result.ErrorMessage);
        Assert.False(string.IsNullOrEmpty(result.User!.ServerAccessToken));
        app.Session.SignIn(result.User);
        return result.User;
    }

    public void Dispose()
    {
        Environment.SetEnvironmentVariable(ServerAddress.Variable, TestEnvironment.ClosedServer);
        try { _process.Kill(entireProcessTree: true); } catch (InvalidOperationException) { }
        _process.WaitForExit(10_000);
        _process.Dispose();
        Http.Dispose();
    }
}
