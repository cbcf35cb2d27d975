/*
 * Loads a web page in a WebBrowser, finds the newest version listed for TaskManager in its text,
 * and compares it with the file version of TaskManager.exe in the working directory. Execute
 * starts the load, and _browser_DocumentCompleted parses the text when a page finishes. It then
 * raises Completed with whether the local copy is up to date. Any failure, or a top-level page
 * without a version line, ends the application instead of raising Completed.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace VersionCheck
{
    /// <summary>
    /// プロジェクトマネージャの最新バージョンチェッククラス
    /// </summary>
    public class VersionCheck
    {
        #region ブログから情報を取得する
        /// <summary>
        /// ブログから情報を取得するWebBrowser
        /// </summary>
        private WebBrowser _browser;
        /// <summary>
        /// ブログから取ってきたバージョン
        /// </summary>
        public string NewestVersion;
        /// <summary>
        /// 今利用中のバージョン
        /// </summary>
        public string Version;
        /// <summary>
        /// バージョン取ってくる際に使用するアプリ名
        /// </summary>
        private const string AppName = "TaskManager";
        /// <summary>
        /// ブログのURL
        /// </summary>
        public string URL;
        /// <summary>
        /// 広告リンクエレメント格納用リスト
        /// </summary>
        public List<HtmlElement> LinkElements = new List<HtmlElement>();
        public List<HtmlElement> AdcLinkElements = new List<HtmlElement>();
        #endregion
        #region カスタムイベント

        /// <summary>
        /// コンプリート時のイベント定義
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e">コンプリートイベント引数 trueなら最新版　falseなら最新版じゃない</param>
        public delegate void CompletedEventHandler(object sender, CompletedEventArgs e);


        /// <summary>
        /// チェックの処理完了時に通知するイベント
        /// </summary>
        public event CompletedEventHandler Completed;
        /// <summary>
        /// イベント通知メソッド
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnCompleted(object sender, CompletedEventArgs e)
        {
            // Skipped when nothing has subscribed, so raising with no handler does nothing.
            if(Completed != null)
            {
                Completed(sender, e);
            }
        }

        public class CompletedEventArgs : EventArgs
        {
            //trueなら最新版を使用中
            public bool IsNewestVersion = false;
        }
        #endregion

       

        /// <summary>
        /// ブラウザを生成する
        /// </summary>
        public void Execute()
        {
            _browser = new WebBrowser();
            _browser.DocumentCompleted += _browser_DocumentCompleted;
            // Keeps script error dialogs from appearing for the loaded page.
            _browser.ScriptErrorsSuppressed = true;

            // URL must be set beforehand. Loading begins here, but completion events arrive only
            // once a message loop runs.
            _browser.Url = new Uri(URL);
        }

        private void _browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            var isGetVersion = false;
            try
            {
                var doc = _browser.Document;
                // Lines are split on CRLF only. A line must contain both the app name and Version
                // to count, and a later match overwrites an earlier one.
                var items = Regex.Split(doc.Body.InnerText, "\r\n");
                foreach (var item in items)
                {
                    if (item.IndexOf(AppName) > -1)
                    {
                        //バージョンの取っ手くる
                        if (item.IndexOf(@"Version") > -1)
                        {
                            // Skips the 7 letters of Version plus one separator: from "TaskManager
                            // Version 1.2.3" this yields "1.2.3".
                            var ind = item.IndexOf(@"Version") + 8;
                            NewestVersion = item.Substring(ind);
                            isGetVersion = true;
                        }
                    }
                }
                if (isGetVersion)
                {
                    var e2 = new CompletedEventArgs();
                    Version = GetProjectManagerVersion();
                    e2.IsNewestVersion = CheckNewestVersion(NewestVersion, Version);
                    OnCompleted(this, e2);
                    // Unsubscribed after the first success so later frame or page completions do
                    // not raise Completed again.
                    _browser.DocumentCompleted -= _browser_DocumentCompleted;
                }
                else if (e.Url == _browser.Url)
                {
                    // The page itself, not one of its frames, holds no version line, or failed to
                    // load: the check ends here, as on a failure.
                    Application.Exit();
                }
            }
            catch (Exception)
            {
                // Covers a missing body, an empty or non-numeric version part and other parse
                // failures.
                Application.Exit();
            }
        }
        #region 最新版のバージョンを使用してるか調べるメソッド

        /// <summary>
        /// Compares dot-separated parts numerically, left to right, over the newest version's
        /// parts, and the first differing part decides. Example: newest 1.2.3 against local 1.3.0
        /// is equal at the first part and returns true at the second, since 3 &gt; 2. Equal
        /// versions also return true.
        /// </summary>
        private bool CheckNewestVersion(string newestVersion, string thisVersion)
        {
            var newestVer = Strings.Split(newestVersion, ".");
            var thisVer = Strings.Split(thisVersion, ".");
            for (int i = 0; i < newestVer.Length; i++)
            {
                if (int.Parse(thisVer[i]) > int.Parse(newestVer[i]))
                {
                    return true;
                }
                if (int.Parse(newestVer[i]) > int.Parse(thisVer[i]))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// VersionCheck.exeと同じディレクトリに存在するプロジェクトマネージャのバージョンを取得する。
        /// ディレクトリ名とプロジェクトマネージャ名を変えてたらバージョンは取れない
        /// </summary>
        /// <returns></returns>
        private string GetProjectManagerVersion()
        {
            var version = "";
            // Returns an empty string when TaskManager.exe is absent, which makes int.Parse in
            // CheckNewestVersion throw and the caller's catch exit.
            string[] files = Directory.GetFiles(Environment.CurrentDirectory, "TaskManager.exe");
            foreach (string file in files)
            {
                var pInfo = FileVersionInfo.GetVersionInfo(file);
                version = pInfo.FileVersion;
            }
            return version;
        }
        #endregion
        
    }
}
