// Stand-in for Windows Forms' WebBrowser, compiled into VersionCheck only. Mono here packages no
// browser engine: its WebBrowser sends no request and never raises DocumentCompleted. This one
// fetches the page at Url over HTTP (or file:) and gives its text as a browser's innerText does.
// Declared under the System.Windows.Forms names, so VersionCheck.cs compiles unchanged (CS0436).
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace System.Windows.Forms
{
    public class WebBrowser : Control
    {
        private Uri _url;

        public event WebBrowserDocumentCompletedEventHandler DocumentCompleted;

        public bool ScriptErrorsSuppressed { get; set; }

        public HtmlDocument Document { get; private set; }

        /// <summary>
        /// Setting it starts loading; DocumentCompleted follows from the message loop.
        /// </summary>
        public Uri Url
        {
            get { return _url; }
            set
            {
                _url = value;
                // The handle ties the completion to this thread's message loop.
                if (!IsHandleCreated)
                {
                    CreateHandle();
                }
                ThreadPool.QueueUserWorkItem(delegate
                {
                    var text = InnerText(Download(value));
                    BeginInvoke(new MethodInvoker(delegate
                    {
                        Document = new HtmlDocument(text);
                        if (DocumentCompleted != null)
                        {
                            DocumentCompleted(this, new WebBrowserDocumentCompletedEventArgs(value));
                        }
                    }));
                });
            }
        }

        private static string Download(Uri url)
        {
            try
            {
                using (var client = new WebClient { Encoding = Encoding.UTF8 })
                {
                    return client.DownloadString(url);
                }
            }
            catch (WebException ex)
            {
                // A page that can't be loaded shows the error, as a browser's error page does.
                return ex.Message;
            }
        }

        /// <summary>
        /// Drops head, scripts, styles and tags, decodes entities, and ends each block element
        /// and each br with CRLF.
        /// </summary>
        private static string InnerText(string html)
        {
            const RegexOptions options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
            html = Regex.Replace(html, @"<(head|script|style)\b.*?</\1\s*>", "", options);
            html = Regex.Replace(html, @"\s+", " ");
            html = Regex.Replace(html, @"\s*<(br|/?(p|div|h[1-6]|ul|ol|li|table|tr|pre|blockquote|hr|section|article|header|footer))\b[^>]*>\s*", "\r\n", options);
            return WebUtility.HtmlDecode(Regex.Replace(html, "<[^>]*>", "")).Trim();
        }
    }

    public sealed class HtmlDocument
    {
        internal HtmlDocument(string text)
        {
            Body = new HtmlElement(text);
        }

        public HtmlElement Body { get; private set; }
    }

    public sealed class HtmlElement
    {
        internal HtmlElement(string innerText)
        {
            InnerText = innerText;
        }

        public string InnerText { get; private set; }
    }
}
