/*
 * Decides at startup whether a version check is due and, if so, runs it behind a hidden dialog.
 * The XML settings in the working directory hold the last check date and a span in days. A due
 * check starts VersionCheck, saves today's date, and runs MsgDialog's message loop until
 * Check_Completed exits or reveals the dialog.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace VersionCheck
{
    internal static class Program
    {
        static VersionCheck VersionCheck;

        const string config = "VersionCheckConfig.xml";

        public const string blogURL = @"https://version-info.example";
        static MsgDialog frm;

        [STAThread]
        private static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // Relative to the working directory, not the executable's folder.
            var path = Path.Combine(Environment.CurrentDirectory, config);
            Config c;
            // First run stores today's date, so the test below finds 0 days elapsed and skips the
            // check.
            if(!File.Exists(path))
            {
                c = new Config();
                c.VersionCheckDate = DateTime.Now.ToString("yyyy/MM/dd");
                c.VersionCheckSpan = 1;
                SaveXML(c, path);
            }
            else
            {
                c = ReadXML(path);
                // A zero span counts as 1 in memory only; it is written back only when a check
                // runs and SaveXML is called again.
                if(c.VersionCheckSpan == 0)
                {
                    c.VersionCheckSpan = 1;
                }
            }
            if(c != null)
            {
                var needCheck = false;
                if(c.VersionCheckDate == "")
                {
                    needCheck = true;
                }
                else
                {
                    DateTime lastDate;
                    if (DateTime.TryParse(c.VersionCheckDate, out lastDate))
                    {
                        // The stored date parses as midnight and Days truncates. With span 1, a
                        // date from earlier today gives 0, while one from yesterday gives at least
                        // 1.
                        if ((DateTime.Now - lastDate).Days >= c.VersionCheckSpan)
                        {
                            needCheck = true;
                        }
                    }
                }

                if (needCheck)
                {
                    VersionCheck = new VersionCheck()
                    {
                        URL = System.Configuration.ConfigurationManager.AppSettings["blogURL"] ?? blogURL
                    };
                    VersionCheck.Completed += Check_Completed;
                    VersionCheck.Execute();
                    // フォームのインスタンスを作り　作る時にイベントを登録
                    frm = new MsgDialog();
                    // FormがShownになったら
                    frm.Shown += Frm_Shown;

                    //時間更新
                    c.VersionCheckDate = DateTime.Now.ToString("yyyy/MM/dd");
                    // Saved before the result arrives, so a failed check still waits a full span
                    // before the next one.
                    SaveXML(c, path);
                    // DocumentCompleted is raised only while this loop pumps messages.
                    Application.Run(frm);
                }
            }

        }
        private static Config ReadXML(string path)
        {
            var serializer = new XmlSerializer(typeof(Config));
            var sr = new StreamReader(path, new UTF8Encoding(false));
            var config = (Config)serializer.Deserialize(sr);
            sr.Close();
            return config;
        }

        private static void SaveXML(Config _config, string path)
        {
            var serializer = new XmlSerializer(typeof(Config));
            var sw = new StreamWriter(path, false, new UTF8Encoding(false));
            serializer.Serialize(sw, _config);
            sw.Close();
        }

        private static void Frm_Shown(object sender, EventArgs e)
        {
            // 表示閉じるボタンを押すとプロジェクトマネージャの起動にいくので、隠しておく
            frm.Visible = false;
        }
        /// <summary>
        /// When the newest version is in use, the loop ends without the dialog ever showing.
        /// </summary>
        private static void Check_Completed(object sender, VersionCheck.CompletedEventArgs e)
        {
            if (e.IsNewestVersion)
            {
                Application.Exit();
            }
            else
            {
                OpenForm();
            }
        }

        private static void OpenForm()
        {
            // フォームを表示する
            // frm.ShowDialog()だとモーダル表示になってVersionCheckの処理待ちが挟まるので、
            frm.Visible = true;
        }
    }
}
