/*
 * HeartbeatService is a MonitorServiceBase that writes a console line at each lifecycle step and
 * on each timed run. Main reads the "monitorSettings" section, hands its services to
 * MonitorServiceManager, and then drives the "heartbeat" entry by name through pause, continue and
 * stop, with sleeps between.
 */
using System;
using System.Configuration;
using System.Threading;
using TaskManager;

namespace MonitorExample
{
    /// <summary>
    /// A monitor service that prints each step; App.config names it by "Type, Assembly".
    /// </summary>
    public class HeartbeatService : MonitorServiceBase
    {
        protected override void OnStart(string[] args)
        {
            // The base call comes first so the base class's own start handling runs before
            // anything is printed.
            base.OnStart(args);
            Console.WriteLine("{0} started with {1}", Name, string.Join(";", args));
        }

        protected override void OnExecute()
        {
            // _parameters holds the startup arguments as key=value pairs. A missing "message" key
            // gives null from the Hashtable, which prints as empty text.
            Console.WriteLine("{0:HH:mm:ss} {1}: {2}", DateTime.Now, Name, _parameters["message"]);
        }

        protected override void OnPause()
        {
            base.OnPause();
            Console.WriteLine("{0} paused", Name);
        }

        protected override void OnContiue()
        {
            base.OnContiue();
            Console.WriteLine("{0} continued", Name);
        }

        protected override void OnStop()
        {
            base.OnStop();
            Console.WriteLine("{0} stopped", Name);
        }
    }

    internal static class Program
    {
        private static void Main()
        {
            var settings = (MonitorSettings)ConfigurationManager.GetSection("monitorSettings");
            MonitorServiceManager.Initialize(settings.MonitorServices);
            // The waits give the timer room to run between state changes, so runs should show up
            // before the pause and after the continue.
            Thread.Sleep(3500);
            MonitorServiceManager.PauseService("heartbeat");
            Thread.Sleep(2000);
            MonitorServiceManager.ContinueService("heartbeat");
            Thread.Sleep(2500);
            MonitorServiceManager.StopService("heartbeat");
        }
    }
}
