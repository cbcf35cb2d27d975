/*
 * Each test sets up the config, sets the served page text, runs Main through Run, and then checks
 * whether the dialog appeared, how many requests reached the listener and which date was saved.
 * The listener thread answers every request with the current _page, so a test sets _page before
 * calling Run. Each test gets a fresh random temp folder, which Dispose removes.
 */
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace VersionCheck.Tests
{
    /// <summary>
    /// Runs Program.Main in a working folder that holds the built TaskManager.exe (file version
    /// 1.0.0.0), against a page served on 127.0.0.1 at the blogURL of this project's App.config.
    /// </summary>
    public class ProgramTests : IDisposable
    {
        /// <summary>
        /// Program is internal and static, so Main and its VersionCheck field are reached by
        /// reflection.
        /// </summary>
        private static readonly Type Program = typeof(MsgDialog).Assembly.GetType("VersionCheck.Program");
        private static readonly FieldInfo Check = Program.GetField("VersionCheck", BindingFlags.NonPublic | BindingFlags.Static);
        private static readonly MethodInfo Main = Program.GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
        /// <summary>
        /// Uses the same format Main writes, so saved dates compare as plain strings.
        /// </summary>
        private static readonly string Today = DateTime.Now.ToString("yyyy/MM/dd");
        private readonly string _folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        private readonly string _config;
        private readonly HttpListener _listener = new HttpListener();
        private string _page = "";
        /// <summary>
        /// Incremented on the listener thread and read by the test thread after Run, hence
        /// Interlocked.
        /// </summary>
        private int _requests;

        public ProgramTests()
        {
            Directory.CreateDirectory(_folder);
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TaskManager.exe"),
                Path.Combine(_folder, "TaskManager.exe"));
            // Main builds its config path from the working directory, so this points it at the
            // test folder.
            Environment.CurrentDirectory = _folder;
            _config = Path.Combine(_folder, "VersionCheckConfig.xml");
            // Listens on the blogURL setting that Main also reads, so the check's request arrives
            // here.
            _listener.Prefixes.Add(ConfigurationManager.AppSettings["blogURL"]);
            _listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener.Close();
            // Moving off the folder first lets Directory.Delete remove it.
            Environment.CurrentDirectory = Path.GetTempPath();
            Directory.Delete(_folder, true);
        }

        private void Serve()
        {
            try
            {
                while (true)
                {
                    // Throws once Dispose closes the listener, which ends the loop through the
                    // catch.
                    var context = _listener.GetContext();
                    Interlocked.Increment(ref _requests);
                    var body = Encoding.UTF8.GetBytes("<html><body>" + _page + "</body></html>");
                    context.Response.ContentType = "text/html; charset=utf-8";
                    context.Response.OutputStream.Write(body, 0, body.Length);
                    context.Response.Close();
                }
            }
            catch (Exception)
            {
                // The listener was closed.
            }
        }

        private void WriteConfig(string date, int span)
        {
            // The element names match those XmlSerializer reads into Config, and the date is
            // inserted unescaped.
            File.WriteAllText(_config, "<?xml version=\"1.0\" encoding=\"utf-8\"?><Config><VersionCheckDate>"
                + date + "</VersionCheckDate><VersionCheckSpan>" + span + "</VersionCheckSpan></Config>");
        }

        private string SavedDate()
        {
            return System.Xml.Linq.XDocument.Load(_config).Root.Element("VersionCheckDate").Value;
        }

        /// <summary>
        /// Runs Main on a UI thread of its own and tells whether it showed MsgDialog; closing the
        /// dialog ends the program as a user's close does.
        /// </summary>
        private bool Run()
        {
            var shown = false;
            var timedOut = false;
            var thread = new Thread(() =>
            {
                var started = DateTime.Now;
                // The timer is created on this thread before Main runs, so it ticks only inside
                // Main's Application.Run. When Main decides not to check, it returns at once and
                // the timer never fires.
                var timer = new System.Windows.Forms.Timer { Interval = 50, Enabled = true };
                timer.Tick += delegate
                {
                    var check = (VersionCheck)Check.GetValue(null);
                    // Only a visible dialog counts: Frm_Shown hides the form as it appears, and
                    // only OpenForm makes it visible again.
                    var dialog = Application.OpenForms.OfType<MsgDialog>().FirstOrDefault(f => f.Visible);
                    if (dialog != null && check.Version != null)
                    {
                        shown = true;
                        dialog.Close();
                    }
                    else if (DateTime.Now - started > TimeSpan.FromSeconds(15))
                    {
                        timedOut = true;
                        // Ends Main's message loop so the join succeeds, but timedOut then fails
                        // the test.
                        Application.Exit();
                    }
                };
                Main.Invoke(null, null);
                timer.Dispose();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            Assert.True(thread.Join(TimeSpan.FromSeconds(30)));
            Assert.False(timedOut);
            return shown;
        }

        [Fact]
        public void FirstStartWritesConfigAndChecksNothing()
        {
            // There is no config file, so Main writes today's date with span 1, finds 0 days
            // against that span, and never checks.
            Assert.False(Run());
            Assert.Equal(Today, SavedDate());
            Assert.Contains("<VersionCheckSpan>1</VersionCheckSpan>", File.ReadAllText(_config));
            Assert.Equal(0, _requests);
        }

        [Fact]
        public void OlderInstalledVersionShowsDialogFromLastVersionLine()
        {
            WriteConfig(DateTime.Now.AddDays(-2).ToString("yyyy/MM/dd"), 1);
            _page = "<h1>News</h1><p>TaskManager Version 0.1</p><div>TaskManager &amp; Version 1.0.0.10</div>";
            Assert.True(Run());
            Assert.Equal(1, _requests);
            Assert.Equal(Today, SavedDate());
        }

        [Fact]
        public void SameVersionExitsWithoutWindow()
        {
            WriteConfig("2020/01/01", 1);
            _page = "<p>TaskManager Version 9.0</p><p>TaskManager Version 1.0.0.0</p>";
            Assert.False(Run());
            Assert.Equal(1, _requests);
        }

        [Theory]
        [InlineData("today", 0, 0)]
        [InlineData("", 1, 1)]
        [InlineData("not a date", 1, 0)]
        public void DateAndSpanDecideWhetherToCheck(string date, int span, int requests)
        {
            // With "today" and span 0, the 0 becomes 1 and 0 days fall short, so no request is
            // made. An empty date forces one request. An unparseable date never checks.
            WriteConfig(date == "today" ? Today : date, span);
            _page = "<p>TaskManager Version 0.5</p>";
            Assert.False(Run());
            Assert.Equal(requests, _requests);
        }

        [Theory]
        [InlineData("TaskManager Version 1.x", true)]
        [InlineData("TaskManager Version 2.0", false)]
        [InlineData("TaskManager 2.0", true)]
        public void UnreadableVersionEndsWithoutWindow(string line, bool withTaskManager)
        {
            // The empty date forces a check. An unparseable version, a missing exe and a line
            // without "Version" each expect one request and no window.
            WriteConfig("", 1);
            if (!withTaskManager)
            {
                File.Delete(Path.Combine(_folder, "TaskManager.exe"));
            }
            _page = "<p>" + line + "</p>";
            Assert.False(Run());
            Assert.Equal(1, _requests);
        }
    }
}
