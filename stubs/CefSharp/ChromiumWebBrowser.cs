// Stand-in for the outside CefSharp browser library (CefSharp.WinForms): no Chromium is rebuilt. ChromiumWebBrowser is
// a read-only text view that loads the file or URL it is given and shows the page's text, with its links; it asks the
// request handler before every navigation (Load, or a click on a link), lets the menu handler shape its context menu,
// and lets the drag handler refuse what is dragged onto it.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using CefSharp.Enums;

namespace CefSharp.WinForms
{
    public class ChromiumWebBrowser : RichTextBox, IWebBrowser
    {
        private readonly CefObject moCef = new CefObject();
        private readonly List<Tuple<int, int, string>> moLinks = new List<Tuple<int, int, string>>();

        public IRequestHandler RequestHandler { get; set; }
        public IContextMenuHandler MenuHandler { get; set; }
        public IDragHandler DragHandler { get; set; }
        private string msAddress;

        public ChromiumWebBrowser(string address)
        {
            ReadOnly = true;
            BackColor = SystemColors.Window;
            Dock = DockStyle.Fill;
            if (!String.IsNullOrEmpty(address))
                Load(address);
        }

        public void Load(string url)
        {
            Navigate(url, false);
        }

        private void Navigate(string psUrl, bool pbUserGesture)
        {
            Uri loUri = Uri.TryCreate(psUrl, UriKind.Absolute, out Uri loAbsolute) ? loAbsolute : new Uri(Path.GetFullPath(psUrl));
            // CefSharp calls OnBeforeBrowse on its own browser thread and passes live browser and
            // frame objects, with isRedirect true for redirects. Here it runs synchronously inside
            // Load or the link click, browser and frame are one object with no members, and
            // isRedirect is always false.
            if (RequestHandler != null && RequestHandler.OnBeforeBrowse(this, moCef, moCef, new Request(loUri.AbsoluteUri), pbUserGesture, false))
                return;

            msAddress = loUri.AbsoluteUri;
            string lsHtml;
            try
            {
                if (loUri.IsFile)
                    lsHtml = File.ReadAllText(loUri.LocalPath);
                else
                    using (WebClient loClient = new WebClient { Encoding = Encoding.UTF8 })
                        lsHtml = loClient.DownloadString(loUri);
            }
            catch (Exception e)
            {
                lsHtml = WebUtility.HtmlEncode(msAddress + ": " + e.Message);
            }
            ShowPage(lsHtml);
        }

        // The page's text: whitespace collapsed as a browser does, block ends as line breaks, table cells
        // separated by tabs, tags dropped, entities decoded. Each link's text is marked to be found again.
        private void ShowPage(string psHtml)
        {
            string lsHtml = Regex.Replace(psHtml, @"<(head|script|style)\b.*?</\1\s*>", "", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            List<string> loHrefs = new List<string>();
            lsHtml = Regex.Replace(lsHtml, @"<a\b[^>]*?href\s*=\s*[""']([^""']*)[""'][^>]*>(.*?)</a\s*>", m =>
            {
                loHrefs.Add(WebUtility.HtmlDecode(m.Groups[1].Value));
                string lsText = Regex.Replace(m.Groups[2].Value, @"<[^>]*>", "").Trim();
                return "\u0001" + (lsText.Length > 0 ? lsText : WebUtility.HtmlEncode(m.Groups[1].Value)) + "\u0002";
            }, RegexOptions.Singleline | RegexOptions.IgnoreCase);
            lsHtml = Regex.Replace(lsHtml, @"\s+", " ");
            lsHtml = Regex.Replace(lsHtml, @"<br\s*/?>|</(p|div|tr|table|li|ul|ol|h[1-6]|header|footer)\s*>", "\n", RegexOptions.IgnoreCase);
            lsHtml = Regex.Replace(lsHtml, @"</t[dh]\s*>", "\t", RegexOptions.IgnoreCase);
            lsHtml = WebUtility.HtmlDecode(Regex.Replace(lsHtml, @"<[^>]*>", ""));
            lsHtml = Regex.Replace(lsHtml, @" *\n[ \n]*", "\n").Trim();

            StringBuilder loText = new StringBuilder();
            moLinks.Clear();
            int liStart = 0;
            foreach (char lcChar in lsHtml)
            {
                if (lcChar == '\u0001')
                    liStart = loText.Length;
                else if (lcChar == '\u0002')
                    moLinks.Add(Tuple.Create(liStart, loText.Length - liStart, loHrefs[moLinks.Count]));
                else
                    loText.Append(lcChar);
            }

            Text = loText.ToString();
            foreach (Tuple<int, int, string> loLink in moLinks)
            {
                Select(loLink.Item1, loLink.Item2);
                SelectionColor = Color.Blue;
                SelectionFont = new Font(Font, FontStyle.Underline);
            }
            Select(0, 0);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (e.Button == MouseButtons.Right)
            {
                ShowContextMenu(e.Location);
                return;
            }
            if (e.Button != MouseButtons.Left || SelectionLength > 0)
                return;

            int liIndex = GetCharIndexFromPosition(e.Location);
            foreach (Tuple<int, int, string> loLink in moLinks)
            {
                if (liIndex >= loLink.Item1 && liIndex < loLink.Item1 + loLink.Item2)
                {
                    Navigate(msAddress == null ? loLink.Item3 : new Uri(new Uri(msAddress), loLink.Item3).AbsoluteUri, true);
                    return;
                }
            }
        }

        private void ShowContextMenu(Point poLocation)
        {
            MenuModel loModel = new MenuModel();
            // Only these two items are offered, with fixed labels. CefSharp instead hands the
            // handler Chromium's default menu for the clicked spot.
            loModel.Items.Add(Tuple.Create(CefMenuCommand.Copy, "Kopieren"));
            loModel.Items.Add(Tuple.Create(CefMenuCommand.SelectAll, "Alles auswählen"));
            if (MenuHandler != null)
            {
                MenuHandler.OnBeforeContextMenu(this, moCef, moCef, moCef, loModel);
                if (MenuHandler.RunContextMenu(this, moCef, moCef, moCef, loModel, moCef))
                    return;
            }
            if (loModel.Items.Count == 0)
                return;

            ContextMenuStrip loMenu = new ContextMenuStrip();
            foreach (Tuple<CefMenuCommand, string> loItem in loModel.Items)
            {
                CefMenuCommand leCommand = loItem.Item1;
                loMenu.Items.Add(loItem.Item2, null, (s, a) =>
                {
                    if (MenuHandler != null && MenuHandler.OnContextMenuCommand(this, moCef, moCef, moCef, leCommand, CefEventFlags.None))
                        return;
                    if (leCommand == CefMenuCommand.Copy)
                        Copy();
                    else
                        SelectAll();
                });
            }
            loMenu.Closed += (s, a) => MenuHandler?.OnContextMenuDismissed(this, moCef, moCef);
            loMenu.Show(this, poLocation);
        }

        protected override void OnDragEnter(DragEventArgs e)
        {
            base.OnDragEnter(e);
            DragOperationsMask leMask = DragOperationsMask.None;
            if ((e.AllowedEffect & DragDropEffects.Copy) != 0) leMask |= DragOperationsMask.Copy;
            if ((e.AllowedEffect & DragDropEffects.Link) != 0) leMask |= DragOperationsMask.Link;
            if ((e.AllowedEffect & DragDropEffects.Move) != 0) leMask |= DragOperationsMask.Move;
            // The drag data passed to the handler carries nothing, whereas in CefSharp it holds
            // the dragged text, link or file names. A handler here can only accept or refuse by
            // the mask.
            if (DragHandler != null && DragHandler.OnDragEnter(this, moCef, new DragData(), leMask))
                e.Effect = DragDropEffects.None;
        }

        private sealed class CefObject : IBrowser, IFrame, IContextMenuParams, IRunContextMenuCallback
        {
        }

        private sealed class Request : IRequest
        {
            public Request(string psUrl) { Url = psUrl; }
            public string Url { get; }
        }

        private sealed class MenuModel : IMenuModel
        {
            public readonly List<Tuple<CefMenuCommand, string>> Items = new List<Tuple<CefMenuCommand, string>>();
            public void Clear() { Items.Clear(); }
        }

        private sealed class DragData : IDragData
        {
            public void Dispose() { }
        }
    }
}
