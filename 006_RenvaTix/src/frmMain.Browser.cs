using System;
using System.Windows.Forms;
using System.Timers;
using System.Diagnostics;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Permissions;
using DevComponents.AdvTree;
using DevComponents.DotNetBar;
using RenviVik;
using Logging = RenviVik.Logging;
using TorroBex;
using AEZip;
using ValbeTo;
using auditDAO;
using auditDAO.Records;
using ServiceInterchanger;

using miteDex;

namespace RenvaTix
{
	public partial class frmMain : DevComponents.DotNetBar.Office2007RibbonForm
	{
		private static readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();

		public class CustomMenuHandler : CefSharp.IContextMenuHandler
		{
			public void OnBeforeContextMenu(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, CefSharp.IFrame frame, CefSharp.IContextMenuParams parameters, CefSharp.IMenuModel model) // v4.1
			{
				model.Clear();
			}

			public void OnContextMenuDismissed(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, CefSharp.IFrame frame) // v4.1
			{
			}

			public bool OnContextMenuCommand(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, CefSharp.IFrame frame, CefSharp.IContextMenuParams parameters, CefSharp.CefMenuCommand commandId, CefSharp.CefEventFlags eventFlags) // v4.1
			{
				return false;
			}

			public bool RunContextMenu(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, CefSharp.IFrame frame, CefSharp.IContextMenuParams parameters, CefSharp.IMenuModel model, CefSharp.IRunContextMenuCallback callback) // v4 72
			{
				return false;
			}
		}

		public class CustomRequestHandler : CefSharp.IRequestHandler
		{
			private readonly string msResolvedApplicationReportDir;
			private readonly frmMain moFrmMain;

			public CustomRequestHandler(string psResolvedApplicationReportDir, frmMain poFrmMain)
			{
				// The setting's folders are written with backslashes; a page's local path has the
				// system's separator (the same on Windows, '/' under Mono).
				msResolvedApplicationReportDir = psResolvedApplicationReportDir.Replace('\\', System.IO.Path.DirectorySeparatorChar);
				moFrmMain = poFrmMain;
			}

			public bool OnBeforeBrowse(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, CefSharp.IFrame frame, CefSharp.IRequest request, bool userGesture, bool isRedirect) // v85
			{
				try
				{
					Logging.TraceEnterMethods(this);

					// Pages from the report folder are shown in the browser control; any other
					// link is kept out of it.
					if (new Uri(request.Url).LocalPath.ToLower().IndexOf(msResolvedApplicationReportDir.ToLower()) == -1)
					{
						moLogger.Debug("OnBeforeBrowse.LocalPath: {0}", new Uri(request.Url).LocalPath);
						moLogger.Debug("OnBeforeBrowse.msResolvedApplicationReportDir: {0}", msResolvedApplicationReportDir);

						System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

						// File links are shown selected in their folder rather than opened; only web and mail links are opened.
						Uri loTargetUri = new Uri(request.Url);
						if (request.Url.ToString().ToLower().StartsWith("file"))
						{
							System.Diagnostics.Process.Start("explorer.exe", "/select,\"" + loTargetUri.LocalPath + "\"");
						}
						else if (loTargetUri.Scheme == Uri.UriSchemeHttp || loTargetUri.Scheme == Uri.UriSchemeHttps || loTargetUri.Scheme == Uri.UriSchemeMailto)
							System.Diagnostics.Process.Start(loTargetUri.AbsoluteUri);
						else
							moLogger.Debug("OnBeforeBrowse: link not opened: {0}", request.Url);

						return true;
					}
					
					return false;
				}
				catch (System.Exception e)
				{
					moLogger.Error("OnBeforeBrowse: {0} - File: '{1}'", e.Message, System.Web.HttpUtility.UrlDecode(request.Url));

					moFrmMain.HandleException(moFrmMain, e, false);

					return true;
				}
				finally
				{
					System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
					Logging.TraceLeaveMethods(this);
				}
			}

			public void OnDocumentAvailableInMainFrame(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser) // v15.0+
			{
			}

			public void OnPluginCrashed(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, string pluginPath)
			{
			}

			public void OnRenderViewReady(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser)
			{
			}
			
			public void OnRenderProcessTerminated(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, CefSharp.CefTerminationStatus status) // v71 cefshar
			{
			}

			public bool OnOpenUrlFromTab(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, CefSharp.IFrame frame, string targetUrl, CefSharp.WindowOpenDisposition targetDisposition, bool userGesture) // v32
			{
				return false;
			}

			public CefSharp.IResourceRequestHandler GetResourceRequestHandler(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, CefSharp.IFrame frame, CefSharp.IRequest request,
				bool isNavigation, bool isDownload, string requestInitiator, ref bool disableDefaultHandling)
			{
				return null;
			}

			public bool GetAuthCredentials(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, string originUrl, bool isProxy, string host, int port, string realm, string scheme, CefSharp.IAuthCallback callback)
			{
				return false;
			}

			public bool OnQuotaRequest(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, string originUrl, long newSize, CefSharp.IRequestCallback callback)
			{
				return false;
			}

			public bool OnCertificateError(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, CefSharp.CefErrorCode errorCode, string requestUrl, CefSharp.ISslInfo sslInfo, CefSharp.IRequestCallback callback)
			{
				return false;
			}

			public bool OnSelectClientCertificate(CefSharp.IWebBrowser chromiumWebBrowser, CefSharp.IBrowser browser, bool isProxy, string host, int port, System.Security.Cryptography.X509Certificates.X509Certificate2Collection certificates, CefSharp.ISelectClientCertificateCallback callback)
			{
				return false;
			}
		} ;

		#region Delegate Methods

		/// <summary>
		/// Delegate for calling frmMain.HandleException
		/// </summary>
		/// <param name="poOwner">Form to consider the owner of the exception window</param>
		/// <param name="poEx">Exception to handle.</param>
		/// <param name="pbLogException">Indicates whether to write the exception to the log.</param>
		internal delegate void HandleExceptionD(IWin32Window poOwner, Exception poEx, bool pbLogException);

		/// <summary>
		/// Delegate for reloading the assessments shown in the assessment grid.
		/// </summary>
		/// <param name="poARL">List containing new assessments.</param>
		public delegate void moGridAssessmentCtl_OnReloadAssessmentsD(System.Collections.Generic.List<auditDAO.Records.AssessmentsRecord> poARL, AssessmentsRecord poAR, Boolean pbIsAutorefresh);

		/// <summary>
		/// Delegate for calling frmMain.scheduleAssessmentCtl_AssessmentsReloaded
		/// </summary>
		/// <param name="poARL">List containing assessments that have been reloaded.</param>
		public delegate void moScheduleAssessmentCtl_AssessmentsReloadedD(List<AssessmentsRecord> poARL, AssessmentsRecord poAR);
		#endregion
	}	//*#* End of frmMain Class
}	//*#* End of RenvaTix Namespace
