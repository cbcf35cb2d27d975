/*
 * Passes a task id from a new launch to an already running instance over a local named pipe. A
 * starting process first calls TryHandOffToRunningInstance. The running instance, after
 * StartListening, loops forever: it accepts one client, reads one line and passes the parsed id to
 * the callback.
 */
using System.IO;
using System.IO.Pipes;

namespace TaskManager.Services;

public static class TaskOpenPipe
{
    private const string PipeName = "TaskManagerWeltenix.OpenTaskPipe";
    private static bool _listening;

    public static bool TryHandOffToRunningInstance(int taskId)
    {
        try
        {
            using var client = new NamedPipeClientStream(".", PipeName, PipeDirection.Out);
            // Waits at most 300 ms; if no server answers, the exception leads to false, so the
            // caller can open the task itself.
            client.Connect(300);
            using var writer = new StreamWriter(client) { AutoFlush = true };
            writer.WriteLine(taskId);
            return true;
        }
        catch
        {
            return false;
        }
    }

    public static void StartListening(Action<int> onTaskRequested)
    {
        // Later calls are ignored, and the first callback stays in effect.
        if (_listening)
            return;
        _listening = true;
        _ = Task.Run(async () =>
        {
            while (true)
            {
                try
                {
                    using var server = new NamedPipeServerStream(PipeName, PipeDirection.In, 1);
                    await server.WaitForConnectionAsync();
                    using var reader = new StreamReader(server);
                    var line = await reader.ReadLineAsync();
                    // Non-numeric lines are dropped. The callback runs on a thread-pool thread,
                    // not the caller's.
                    if (int.TryParse(line, out var taskId))
                        onTaskRequested(taskId);
                }
                catch
                {
                    // After any failure, the loop pauses before creating a new server, so repeated
                    // errors do not spin the CPU.
                    await Task.Delay(500);
                }
            }
        });
    }
}
