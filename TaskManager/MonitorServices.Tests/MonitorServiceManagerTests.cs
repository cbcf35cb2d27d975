/*
 * Tests drive the static MonitorServiceManager through its whole cycle: adding by StartType,
 * pausing, continuing, stopping and removing, loading from a config file and reloading it,
 * renaming, failing runs, GenericMonitorService events, bad arguments, and the config watcher.
 * Because the manager's state is shared across the process, each test picks its own service names
 * and removes what it added. CountingService counts timer runs. ExecutionsDuring turns those
 * counts into a check that a service is running or idle.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Threading;
using TaskManager;
using Xunit;

namespace MonitorServices.Tests
{
    /// <summary>
    /// A service that counts its executions and shows the parameters parsed from its arguments.
    /// </summary>
    public class CountingService : MonitorServiceBase
    {
        /// <summary>
        /// This is a field rather than a property so that Interlocked.Increment can take it by ref.
        /// Runs come from timer callbacks, while the test thread reads the count.
        /// </summary>
        public int Executions;

        public Hashtable Parameters
        {
            get { return _parameters; }
        }

        protected override void OnExecute()
        {
            // Incrementing atomically keeps the count right even when callbacks on different
            // threads overlap.
            Interlocked.Increment(ref Executions);
        }
    }

    /// <summary>
    /// A service whose every run throws.
    /// </summary>
    public class ThrowingService : CountingService
    {
        protected override void OnExecute()
        {
            // The count goes up before the throw, so a failed run is still counted. That is what
            // lets the test see that later runs still happen.
            base.OnExecute();
            throw new InvalidOperationException("run failed");
        }
    }

    /// <summary>
    /// MonitorServiceManager is static and Initialize runs once a process, so each test uses names
    /// of its own.
    /// </summary>
    public class MonitorServiceManagerTests
    {
        private static CountingService Service(string name, StartType startType)
        {
            // Interval is in milliseconds here: with 50, the ExecutionsDuring window spans about
            // eight runs.
            return new CountingService { Name = name, Interval = 50, StartType = startType };
        }

        /// <summary>
        /// Waits a few intervals and gives the executions that happened meanwhile.
        /// </summary>
        private static int ExecutionsDuring(CountingService service)
        {
            // The first sleep lets a start or state change settle before sampling, so a run
            // already under way is not counted in the window.
            Thread.Sleep(100);
            int before = service.Executions;
            // A 400 ms window at a 50 ms interval gives about 8 runs, and 0 means the timer is not
            // firing.
            Thread.Sleep(400);
            return service.Executions - before;
        }

        [Fact]
        public void AddStartsByStartType()
        {
            var automatic = Service("add-automatic", StartType.Automatic);
            MonitorServiceManager.Add(automatic, new[] { "a=1", "b=2" });
            Assert.True(automatic.IsRunning);
            Assert.Equal("1", automatic.Parameters["a"]);
            Assert.Equal("2", automatic.Parameters["b"]);
            // The range 2–12 allows for timer jitter around the expected 8.
            Assert.InRange(ExecutionsDuring(automatic), 2, 12);

            var manual = Service("add-manual", StartType.Manual);
            MonitorServiceManager.Add(manual, null);
            Assert.False(manual.IsRunning);
            Assert.Equal(0, ExecutionsDuring(manual));
            MonitorServiceManager.StartService("add-manual");
            Assert.True(manual.IsRunning);
            Assert.True(ExecutionsDuring(manual) > 0);

            var disabled = Service("add-disabled", StartType.Disabled);
            MonitorServiceManager.Add(disabled, null);
            // StartService on a Disabled service is expected to leave it stopped.
            MonitorServiceManager.StartService(disabled);
            Assert.False(disabled.IsRunning);
            Assert.Equal(0, ExecutionsDuring(disabled));
            // Removing the service stops its timer and frees the name for the rest of the process.
            MonitorServiceManager.Remove("add-automatic");

            // A service added under a name already taken replaces the one there, whose timer stops.
            var replaced = Service("add-replaced", StartType.Automatic);
            MonitorServiceManager.Add(replaced, null);
            MonitorServiceManager.Add(Service("add-replaced", StartType.Manual), null);
            // Zero runs on the first instance show that its timer was stopped when the second one
            // took the name.
            Assert.Equal(0, ExecutionsDuring(replaced));
            MonitorServiceManager.Remove("add-replaced");
        }

        [Fact]
        public void PauseContinueStopAndRemove()
        {
            var service = Service("control", StartType.Automatic);
            // This overload takes the key explicitly instead of reading it from service.Name.
            MonitorServiceManager.Add("control", service, null);
            Assert.Contains(service, MonitorServiceManager.Values);
            MonitorServiceManager.PauseService("control");
            Assert.True(service.IsPaused);
            Assert.Equal(0, ExecutionsDuring(service));
            MonitorServiceManager.ContinueService(service);
            Assert.True(ExecutionsDuring(service) > 0);
            MonitorServiceManager.StopService(service);
            Assert.False(service.IsRunning);
            Assert.Equal(0, ExecutionsDuring(service));
            // A stopped service can be started again by name.
            MonitorServiceManager.StartService("control");
            Assert.True(ExecutionsDuring(service) > 0);

            MonitorServiceManager.Remove(service);
            Assert.False(MonitorServiceManager.ContainsKey("control"));
            Assert.DoesNotContain(service, MonitorServiceManager.Values);
            Assert.Null(MonitorServiceManager.Get("control"));
            Assert.Equal(0, ExecutionsDuring(service));
            // Remove is expected to dispose the timer: calling Change on a disposed
            // System.Threading.Timer throws ObjectDisposedException.
            Assert.Throws<ObjectDisposedException>(() => service.TimerState.Timer.Change(0, 50));
        }

        [Fact]
        public void InitializeAndReloadFromConfigFile()
        {
            // The config is written to a temp file and opened through OpenMappedExeConfiguration,
            // so the test never touches the test host's own config.
            var file = Path.GetTempFileName();
            // The interval attribute is in seconds, so '2' is expected to read back as 2000 ms.
            // StartupArgs uses ';' between key=value pairs.
            var entries = "<add name='config-counting' type='MonitorServices.Tests.CountingService, MonitorServices.Tests' interval='2' startType='Automatic' StartupArgs='a=1;b=2' />"
                + "<add name='config-generic' type='TaskManager.GenericMonitorService' interval='5' startType='Manual' StartupArgs='' />";
            File.WriteAllText(file, "<configuration><configSections><section name='monitorSettings' type='TaskManager.MonitorSettings, MonitorServices' /></configSections>"
                + "<monitorSettings><monitorServices>" + entries + "</monitorServices></monitorSettings></configuration>");
            var config = ConfigurationManager.OpenMappedExeConfiguration(new ExeConfigurationFileMap { ExeConfigFilename = file }, ConfigurationUserLevel.None);
            var settings = (MonitorSettings)config.GetSection("monitorSettings");

            MonitorServiceManager.Initialize(settings.MonitorServices);
            var counting = (CountingService)MonitorServiceManager.Get("config-counting");
            Assert.Equal("config-counting", counting.Name);
            Assert.Equal(2000, counting.Interval);
            Assert.True(counting.IsRunning);
            Assert.Equal("2", counting.Parameters["b"]);
            var generic = MonitorServiceManager.Get("config-generic");
            Assert.IsType<GenericMonitorService>(generic);
            Assert.Equal(StartType.Manual, generic.StartType);
            Assert.False(generic.IsRunning);

            // These edits change only the in-memory elements, not the file.
            var reload = settings.MonitorServices.Get("config-counting");
            reload.Interval = 7;
            reload.StartType = StartType.Disabled;
            settings.MonitorServices.Get("config-generic").Name = "config-new";
            // Reload is expected to apply interval and StartType to the existing instance, which
            // is why counting itself shows 7000 and Disabled. It adds no service for the renamed
            // element.
            MonitorServiceManager.Reload(settings.MonitorServices);
            Assert.Equal(7000, counting.Interval);
            Assert.Equal(StartType.Disabled, counting.StartType);
            Assert.Null(MonitorServiceManager.Get("config-new"));

            // Initialize has already run in this process, so a second call is expected not to add
            // "config-new" either.
            MonitorServiceManager.Initialize(settings.MonitorServices);
            Assert.Null(MonitorServiceManager.Get("config-new"));
            // The manager looks services up by their current Name, so a rename makes the instance
            // reachable under the new key.
            counting.Name = "config-renamed";
            Assert.Same(counting, MonitorServiceManager.Get("config-renamed"));
            MonitorServiceManager.Remove(counting);
            File.Delete(file);
        }

        [Fact]
        public void RenamedServiceIsFoundUnderNewNameAndKeepsRunning()
        {
            var service = Service("rename-old", StartType.Automatic);
            MonitorServiceManager.Add(service, null);
            // Renaming after Add moves the entry to the new key and leaves the timer running, as
            // the next checks show.
            service.Name = "rename-new";
            Assert.Same(service, MonitorServiceManager.Get("rename-new"));
            Assert.False(MonitorServiceManager.ContainsKey("rename-old"));
            Assert.True(ExecutionsDuring(service) > 0);
            MonitorServiceManager.PauseService("rename-new");
            Assert.Equal(0, ExecutionsDuring(service));
            MonitorServiceManager.StopService("rename-new");
            Assert.False(service.IsRunning);
            MonitorServiceManager.Remove("rename-new");
        }

        [Fact]
        public void ARunThatThrowsIsDroppedAndTheNextOneRuns()
        {
            var failing = new ThrowingService { Name = "throwing", Interval = 50, StartType = StartType.Automatic };
            MonitorServiceManager.Add(failing, null);
            // More than one counted run shows that a run that throws does not stop the timer.
            Assert.True(ExecutionsDuring(failing) > 1);
            MonitorServiceManager.Remove(failing);
        }

        [Fact]
        public void GenericServiceRaisesItsEvents()
        {
            var events = new List<string>();
            var service = new GenericMonitorService { Name = "generic", Interval = 50, StartType = StartType.Manual };
            service.Start += (sender, e) => events.Add("Start " + string.Join(";", e.Arguments));
            // Execute fires on timer threads again and again, so it is recorded once under a lock.
            // That keeps the expected list fixed.
            service.Execute += delegate { lock (events) if (!events.Contains("Execute")) events.Add("Execute"); };
            service.Pause += delegate { events.Add("Pause"); };
            service.Continue += delegate { events.Add("Continue"); };
            service.Stop += delegate { events.Add("Stop"); };
            MonitorServiceManager.Add(service, null);
            // The manual service is started by name with its own arguments, which reach the Start
            // handler as e.Arguments.
            MonitorServiceManager.StartService("generic", new[] { "x=1" });
            // 200 ms is about four intervals, enough for at least one Execute before the pause.
            Thread.Sleep(200);
            MonitorServiceManager.PauseService(service);
            MonitorServiceManager.ContinueService(service);
            MonitorServiceManager.StopService(service);
            Assert.Equal(new[] { "Start x=1", "Execute", "Pause", "Continue", "Stop" }, events);
            MonitorServiceManager.Remove(service);
        }

        [Fact]
        public void ArgumentWithoutValueOrNullServiceFails()
        {
            var service = Service("bad-argument", StartType.Automatic);
            // An argument with no '=' makes Add throw IndexOutOfRangeException, and the service is
            // left not running.
            Assert.Throws<IndexOutOfRangeException>(() => MonitorServiceManager.Add(service, new[] { "novalue" }));
            Assert.False(service.IsRunning);
            // A null service is rejected with ArgumentNullException.
            Assert.Throws<ArgumentNullException>(() => MonitorServiceManager.Add("null-service", null, null));
        }

        [Fact]
        public void ConfigWatcherReportsWrittenConfigFiles()
        {
            // A random folder name keeps runs from seeing each other's files.
            var folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "notes.txt"), "");
            File.WriteAllText(Path.Combine(folder, "app.config"), "");
            var changed = new List<string>();
            // The handler runs on watcher threads, so the list is locked. Disposing at the end of
            // the using block stops the watcher.
            using (Utility.CreateConfigWatcher(folder, (sender, e) => { lock (changed) changed.Add(e.Name); }))
            {
                // The pause lets the watcher start before the files are written.
                Thread.Sleep(500);
                File.AppendAllText(Path.Combine(folder, "notes.txt"), "x");
                File.AppendAllText(Path.Combine(folder, "app.config"), "<configuration />");
                // This polls for up to 5 s (50 × 100 ms) and stops at the first reported change.
                for (int i = 0; i < 50 && changed.Count == 0; i++)
                {
                    Thread.Sleep(100);
                }
            }
            Assert.Contains("app.config", changed);
            // The .txt write is expected to go unreported; only the config file counts.
            Assert.DoesNotContain("notes.txt", changed);
            Directory.Delete(folder, true);
        }
    }
}
