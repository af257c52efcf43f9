using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml.Serialization;
using auditDAO.Records;
using dorlaVik;
using RenvaTix;
using Xunit;

/// <summary>
/// The manager's main window behind the licence checks, against the auditService host of
/// EngineFixture (own port, own database, users TESTER and OTHER). Test code sets up the state a
/// passed PritaNex InitFramework leaves (the shipped SystemConfig.xml/BrandingConfig.xml read as
/// it reads them, its folders, icons, language, an application licence loaded for TESTER) and builds the
/// engine through its private constructor; then the window is shown on its own UI thread, and its
/// own Load and first detail-timer tick log on and build the workspaces. Everything that touches
/// the window runs on that thread: Ui(...) / Begin(...).
/// </summary>
public class ManagerFixture : IDisposable
{
    public const string WinUser = "TESTER";
    private static readonly TimeSpan Timeout = TimeSpan.FromSeconds(60);

    public readonly EngineFixture Service = new EngineFixture();
    public AMEngine.Engine Engine { get; private set; }
    public frmMain Main { get; private set; }

    private Thread moUiThread;
    private Control moInvoker;

    public ManagerFixture()
    {
        var loReady = new ManualResetEventSlim();
        Exception loError = null;
        moUiThread = new Thread(() =>
        {
            try
            {
                moInvoker = new Control();
                moInvoker.CreateControl();
                Engine = ChecksPassed();
            }
            catch (Exception ex)
            {
                loError = ex;
            }
            loReady.Set();
            if (loError == null) Application.Run();
        }) { IsBackground = true, Name = "manager UI" };
        moUiThread.SetApartmentState(ApartmentState.STA);
        moUiThread.Start();
        loReady.Wait();
        if (loError != null) throw loError;
        Main = StartWindow();
        InstallTemplate();
    }

    /// <summary>
    /// The signed template of EngineFixture.SignedTemplateFile, installed as its user installs it
    /// (Templates pane, Install, file dialog); the tests' assessments are made from it.
    /// </summary>
    private void InstallTemplate()
    {
        string lsFile = Service.SignedTemplateFile();
        Ui(() => Main.dciTemplates.Selected = true);
        Task loInstall = Begin(() => Click("biInstallTemplate"));
        AnswerFileDialog(lsFile);
        Assert.Contains("'Vorlage'", WaitForMessage());
        Done(loInstall);
        Service.Template = Engine.DAOReadAllTemplates().Single(t => t.Name == "Vorlage");
        Ui(() => Main.dciAssessments.Selected = true);
    }

    /// <summary>
    /// The program's start after the checks (clsMain.Main: new frmMain, shown): its Load starts
    /// the detail timer, whose first tick logs on and builds the workspaces. Returns the window
    /// once they are built.
    /// </summary>
    public frmMain StartWindow()
    {
        frmMain loWindow = null;
        Task loShown = Begin(() =>
        {
            loWindow = new frmMain(Engine);
            loWindow.Show();
        });
        WaitUntil(() => loShown.IsFaulted || (loWindow != null && (loWindow.IsDisposed || Field<bool>("mbGridsAreInitizialised", loWindow))), "the workspaces");
        if (loShown.IsFaulted) throw loShown.Exception.InnerException;
        Assert.False(loWindow.IsDisposed, "the main window closed at start");
        return loWindow;
    }

    /// <summary>
    /// What InitFramework leaves once its checks are passed, and the engine built on it.
    /// </summary>
    private AMEngine.Engine ChecksPassed()
    {
        string lsStartup = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar);
        string lsManager = Path.Combine(lsStartup, "manager");
        foreach (string lsVariable in new[] { "AppData", "ProgramData", "UserProfile" })
            Environment.SetEnvironmentVariable(lsVariable, Path.Combine(Service.Folder, "client", lsVariable));
        SetStatic("_ApplicationStartupPath", lsStartup);
        SetStatic("_SystemConfigPath", Path.Combine(lsManager, "SystemConfig.xml"));
        SetStatic("_BrandingConfigPath", Path.Combine(lsManager, "BrandingConfig.xml"));
        Directory.SetCurrentDirectory(lsStartup);

        var loHandler = new PritaNex.Handler
        {
            BrandingSettings = Load<PritaNex.BrandingSettings>(PritaNex.Handler.BrandingConfigPath),
            SystemSettings = Load<PritaNex.SystemSettings>(PritaNex.Handler.SystemConfigPath),
            UserSettings = new PritaNex.UserSettings { CheckForUpdates = false },
            DynamicSettings = new PritaNex.DynamicSettings()
        };
        loHandler.SystemSettings.ServerListenerPrefix = Service.Prefix;
        loHandler.SystemSettings.CheckDirectories(true, loHandler.BrandingSettings.ApplicationName);
        loHandler.UserSettings.LanguageFile = loHandler.SystemSettings.DefaultLanguageFile;
        loHandler.UserSettings.FeatureFile = loHandler.SystemSettings.DefaultFeatureFile;
        SetStatic("_IconHandler", new PritaNex.IconHandler(Path.Combine(lsStartup, "repository", "icons")));
        PritaNex.Handler.LanguageHandler = (PritaNex.LanguageHandler)typeof(PritaNex.Handler).GetMethod("LoadLanguage", BindingFlags.NonPublic | BindingFlags.Static)
            .Invoke(null, new object[] { Path.Combine(lsStartup, "repository", PritaNex.Handler.RepositoryLanguageDir, loHandler.UserSettings.LanguageFile + ".xml") });
        PritaNex.Handler.ApplicationLicense = EngineFixture.Licence(new LicenseKey { Name = "License.AddIn.Planung", Value = WinUser },
                                                      new LicenseKey { Name = "License.AddIn.IstZeiten", Value = WinUser },
                                                      new LicenseKey { Name = "License.AddIn.DKR", Value = WinUser });

        return EngineFixture.NewEngine(loHandler, EngineFixture.Customer, WinUser);
    }

    private static T Load<T>(string psFile)
    {
        using (var loReader = new StreamReader(psFile, System.Text.Encoding.UTF8))
            return (T)new XmlSerializer(typeof(T)).Deserialize(loReader);
    }

    private static void SetStatic(string psField, object poValue) =>
        typeof(PritaNex.Handler).GetField(psField, BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, poValue);

    #region For the tests

    /// <summary>
    /// A new assessment of a new subject (named like it) through the engine.
    /// </summary>
    public AssessmentsRecord NewAssessment(string psName, DateTime pdStart, DateTime pdEnd) => Service.NewAssessment(Engine, psName, pdStart, pdEnd);

    /// <summary>
    /// Runs on the window's thread and waits for it; exceptions come back to the test.
    /// </summary>
    public T Ui<T>(Func<T> poFunc)
    {
        T loResult = default(T);
        Exception loError = null;
        IAsyncResult loCall = moInvoker.BeginInvoke(new Action(() => { try { loResult = poFunc(); } catch (Exception ex) { loError = ex; } }));
        if (!loCall.AsyncWaitHandle.WaitOne(Timeout))
            throw new TimeoutException("the window's thread is busy (a modal dialog open? use Begin)");
        if (loError != null) throw new TargetInvocationException(loError);
        return loResult;
    }

    public void Ui(Action poAction) => Ui(() => { poAction(); return true; });

    /// <summary>
    /// Starts an action on the window's thread without waiting: for clicks that open a modal
    /// dialog or message box (find it with WaitForForm / WaitForMessage, then await the task).
    /// </summary>
    public Task Begin(Action poAction)
    {
        var loDone = new TaskCompletionSource<bool>();
        moInvoker.BeginInvoke(new Action(() =>
        {
            try { poAction(); loDone.SetResult(true); } catch (Exception ex) { loDone.SetException(ex); }
        }));
        return loDone.Task;
    }

    /// <summary>
    /// Waits for a command started with Begin to end (failing with the open message box's text).
    /// </summary>
    public void Done(Task poTask)
    {
        WaitUntil(() => poTask.IsCompleted, "the command to end");
        poTask.Wait();
    }

    /// <summary>
    /// Clicks a control or item of the main window (or of poForm) by its field name, e.g.
    /// "biAssessmentCreate", through its own Click event. Use inside Begin when it opens a dialog.
    /// </summary>
    public void Click(string psName, object poForm = null)
    {
        object loItem = Field<object>(psName, poForm);
        if (loItem is DevComponents.DotNetBar.BaseItem loBaseItem)
            loBaseItem.RaiseClick();
        else if (loItem is Button loButton)
            loButton.PerformClick();
        else if (loItem is ToolStripItem loToolItem)
            loToolItem.PerformClick();
        else
            typeof(Control).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(loItem, new object[] { EventArgs.Empty });
    }

    /// <summary>
    /// A field or property (any visibility) of the main window or of poObject, e.g.
    /// Field&lt;GridAssessmentController&gt;("moGridAssessmentCtl").
    /// </summary>
    public T Field<T>(string psName, object poObject = null)
    {
        poObject = poObject ?? Main;
        const BindingFlags Flags = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static | BindingFlags.FlattenHierarchy;
        for (Type loType = poObject.GetType(); loType != null; loType = loType.BaseType)
        {
            FieldInfo loField = loType.GetField(psName, Flags);
            if (loField != null) return (T)loField.GetValue(poObject);
            PropertyInfo loProperty = loType.GetProperty(psName, Flags);
            if (loProperty != null) return (T)loProperty.GetValue(poObject);
        }
        throw new MissingMemberException(poObject.GetType().Name, psName);
    }

    /// <summary>
    /// Waits for an open form of type T (a dialog shown by a click started with Begin).
    /// </summary>
    public T WaitForForm<T>() where T : Form
    {
        T loForm = null;
        WaitUntil(() => (loForm = Ui(() => Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible))) != null, typeof(T).Name);
        return loForm;
    }

    /// <summary>
    /// Answers the open or save file dialog (Mono's own) with the file psFile.
    /// </summary>
    public void AnswerFileDialog(string psFile)
    {
        Form loDialog = null;
        WaitUntil(() => (loDialog = Ui(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name == "DialogForm"))) != null, "a file dialog");
        Ui(() => loDialog.Controls.OfType<ComboBox>().First(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown).Text = psFile);
        Begin(() => ((Button)loDialog.AcceptButton).PerformClick());
    }

    /// <summary>
    /// Waits for a message box, answers it with peAnswer and returns its text.
    /// </summary>
    public string WaitForMessage(DialogResult peAnswer = DialogResult.OK)
    {
        Form loBox = null;
        WaitUntil(() => (loBox = Ui(() => OpenMessageBoxes().FirstOrDefault())) != null, "a message box");
        return Ui(() =>
        {
            string lsText = MessageText(loBox);
            loBox.DialogResult = peAnswer;
            loBox.Close();
            return lsText;
        });
    }

    /// <summary>
    /// The texts of the message boxes open now (call on the window's thread).
    /// </summary>
    public static List<Form> OpenMessageBoxes() =>
        Application.OpenForms.Cast<Form>().Where(f => f.Visible && f.GetType().Name == "MessageBoxForm").ToList();

    private static string MessageText(Form poBox) =>
        (string)poBox.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(poBox) ?? poBox.Text;

    /// <summary>
    /// Polls (with the window's thread running) until the condition holds; fails after a minute
    /// naming what was awaited and the message boxes that are open.
    /// </summary>
    public void WaitUntil(Func<bool> poCondition, string psWhat)
    {
        DateTime ldEnd = DateTime.Now + Timeout;
        while (!poCondition())
        {
            if (DateTime.Now > ldEnd)
            {
                string lsOpen = string.Join(" | ", Ui(() => OpenMessageBoxes().Select(MessageText).ToList()));
                throw new TimeoutException("waited in vain for " + psWhat + (lsOpen.Length > 0 ? "; open message: " + lsOpen : ""));
            }
            Thread.Sleep(100);
        }
    }

    #endregion

    public void Dispose()
    {
        try
        {
            // The window closes on its own thread (saving its settings); message boxes that come
            // up meanwhile are closed, and after half a minute the thread is left behind.
            Begin(() =>
            {
                Main.Close();
                Application.ExitThread();
            });
            for (DateTime ldEnd = DateTime.Now.AddSeconds(30); moUiThread.IsAlive && DateTime.Now < ldEnd; moUiThread.Join(200))
                moInvoker.BeginInvoke(new Action(() => { foreach (Form loBox in OpenMessageBoxes()) loBox.Close(); }));
        }
        catch (InvalidOperationException)
        {
            // The window's thread ended between the check and the call.
        }
        finally
        {
            Service.Dispose();
        }
    }
}

[CollectionDefinition("manager", DisableParallelization = true)]
public class ManagerCollection : ICollectionFixture<ManagerFixture> { }
