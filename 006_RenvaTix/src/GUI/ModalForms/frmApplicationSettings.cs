/*
 * Shows a modal dialog with three property grids: read-only system facts, the user's editable
 * settings and the server licence with its licensed users. On load the form reads the database
 * info record and the user list through the engine, then builds one PropertyContainer per grid;
 * each container supplies its own property descriptors, and its indexer both stores a value and
 * pushes edits to the engine's user settings as the user makes them. On closing, the form clamps
 * the refresh interval, validates a manual proxy address (keeping the dialog open if it is
 * malformed), applies the settings to the main form's refresh timer and the engine's request
 * timeout, and stores the proxy credentials. The static State and DBInfoRecord fields are shared
 * between the load step and the indexer, which writes a changed state back to the database.
 */
using System;
using System.Text.RegularExpressions;
using DevComponents.DotNetBar;
using System.Collections.Generic;
using RenviVik;
using AMEngine;
using auditDAO.Records;
using DevComponents.Editors;
using DevComponents.DotNetBar.Controls;
using static PritaNex.Handler;
using System.ComponentModel.Design;
using miteDex;
using DevComponents.DotNetBar.SuperGrid.Style;
using System.ComponentModel;
using System.Collections;
using System.Drawing.Design;
using System.Windows.Forms;
using NLog;

namespace RenvaTix.GUI.ModalForms
{
	public sealed partial class frmApplicationSettings : Form
	{
		/// <summary>
		/// Takes the engine that owns all settings and the main form that receives refresh, state
		/// and error handling; both are used by every handler below and passed on to each
		/// PropertyContainer.
		/// </summary>
		public frmApplicationSettings(Engine poAMEngine, frmMain poFrmMain)
		{
			Logging.TraceEnterMethods(this);
			// Runs first so the grids and tab items exist before the Load handler fills them.
			InitializeComponent();
			moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            Logging.TraceLeaveMethods(this);
		}

        private readonly Engine moAMEngine;
        private readonly frmMain moFrmMain;
        /// <summary>
        /// Filled once by FillUserInfoList during Load and handed to the licence grid as the value
        /// of the licensed-logins property.
        /// </summary>
        private readonly List<UserProperties> moUserInfoList = new List<UserProperties>();
        private DateTime _ServiceLicenseDate;
        private string _ServiceVersion;
        private string _LicenseDescription;
        private string _ServerLicenseDescription;
        private string _BindingCustomer = "";
        private string _BindingVendor = "";
        private string _VersionDB;
        /// <summary>
        /// Static so that PropertyContainer's indexer, a nested class without a form reference, can
        /// compare an edited state against the current one.
        /// </summary>
        internal static string State;
        /// <summary>
        /// Kept from GetDBInfoRecord so the indexer can change its State and send the whole record
        /// back through DAOUpdateDatabaseinfo.
        /// </summary>
        internal static DatabaseInfoRecord DBInfoRecord;

        private readonly NLog.Logger moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// The designer also sets this button as the form's CancelButton with DialogResult Cancel,
        /// so Escape reaches the same close path.
        /// </summary>
        private void btnClose_Click(System.Object sender, System.EventArgs e)
		{
			Logging.TraceEnterMethods(this);
			try
			{
				// Raises FormClosing, where validation may set Cancel and keep the dialog open.
				Close();
                } catch (Exception ex) {
                moLogger.Error("btnClose_Click: {0}", ex);
                moFrmMain.HandleException(moFrmMain, ex);
            }
            Logging.TraceLeaveMethods(this);
		}

        /// <summary>
        /// Applies all edited settings when the dialog closes; the grid has already written each
        /// value into UserSettings through PropertyContainer's indexer, so this step only validates
        /// and pushes them to the running parts of the application.
        /// </summary>
        private void frmApplicationSettings_FormClosing(System.Object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            // The clamp runs before the try block, so it is applied even if a later step throws.
            ushort lnRefreshIntervall = moAMEngine.AppHandler.UserSettings.RefreshIntervall;
            // Zero stays zero and means auto-refresh is off; any other value is raised to at least
            // 30 seconds, e.g. 10 becomes 30 while 45 stays 45.
            lnRefreshIntervall = lnRefreshIntervall == 0 ? (ushort)0 : Math.Max(lnRefreshIntervall, (ushort)30);
            moAMEngine.AppHandler.UserSettings.RefreshIntervall = lnRefreshIntervall;
            try
            {
                // An empty or whitespace address skips the check, so clearing the field is always
                // accepted.
                string proxyAddress = moAMEngine.AppHandler.UserSettings.ManualProxyAddress;
                if (!string.IsNullOrWhiteSpace(proxyAddress))
                {
                    const string pattern = @"^(http|https)://\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}(:\d{1,5})*$";
                    Regex rg = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);

                    if (!rg.IsMatch(proxyAddress))
                    {
                        // The message text takes the rejected address and a double line break as
                        // its two format arguments.
                        moFrmMain.ErrorMsgDialog(this, string.Format(LanguageHandler.AllText.Messages.Errors.T2_ProxyStringFormat, proxyAddress, Environment.NewLine + Environment.NewLine));
                        // Keeps the dialog open so the address can be corrected; the steps below
                        // still run and apply the other settings.
                        e.Cancel = true;
                    }
                }

                // Takes effect at once, so method tracing switches on or off without a restart.
                Logging.ActivateMethodTrace = moAMEngine.AppHandler.UserSettings.ActivateManagerTrace;
                // Saves this form's settings; Load reads them back with RestoreFormSettings.
                moAMEngine.AppHandler.DynamicSettings.SetFormSettings(this);
                // Three cases follow from the clamped interval: zero with a running timer stops
                // auto-refresh, a running timer gets the new period in milliseconds (45 s gives
                // 45000), and no timer with a positive interval starts one; zero with no timer
                // does nothing.
                if (lnRefreshIntervall == 0 & moFrmMain.moRefreshTimer != null)
                {
                    moFrmMain.DisableAssessmentsAutoRefresh();
                }
                else if (moFrmMain.moRefreshTimer != null)
                {
                    moFrmMain.moRefreshTimer.Interval = lnRefreshIntervall * 1000;
                }
                else if (lnRefreshIntervall > 0)
                {
                    moFrmMain.EnableAssessmentsAutoRefresh(lnRefreshIntervall);
                }
                // A user timeout of zero means none was chosen, so the system-wide timeout is used
                // instead.
                if (moAMEngine.AppHandler.UserSettings.RequestTimeout > 0)
                {
                    moAMEngine.RequestTimeout = moAMEngine.AppHandler.UserSettings.RequestTimeout;
                }
                else
                {
                    moAMEngine.RequestTimeout = moAMEngine.AppHandler.SystemSettings.RequestTimeout;
                }

                // Both stored entries are cleared first, so turning off credential saving, or
                // leaving a field blank, leaves nothing stored from an earlier session.
                moAMEngine.AppHandler.DynamicSettings.SetStringValue( "PX", "");
                moAMEngine.AppHandler.DynamicSettings.SetStringValue( "PY", "");
                if(moAMEngine.AppHandler.UserSettings.SaveProxyCredentials)
                {
                    if (!string.IsNullOrWhiteSpace(ProxyProvider.ProxyUser))
                    {
                        // The user name and password are each written only when present and only
                        // after passing through the engine's EncryptTD.
                        moAMEngine.AppHandler.DynamicSettings.SetStringValue("PX", moAMEngine.EncryptTD(ProxyProvider.ProxyUser));
                    }

                    if (!string.IsNullOrWhiteSpace(ProxyProvider.ProxyPW))
                    {
                        moAMEngine.AppHandler.DynamicSettings.SetStringValue("PY", moAMEngine.EncryptTD(ProxyProvider.ProxyPW));
                    }
                }

	    } catch (Exception ex) {
                moLogger.Error("FormClosing: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Fills the three property grids: the read-only system facts (versions, service address,
        /// directories), the user's own settings (written back through PropertyContainer's
        /// indexer) and the server licence with the licensed users.
        /// </summary>
        private void frmApplicationSettings_Load(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Property names, categories and descriptions are localized label texts; the names
                // double as keys in the container and as the switch values in its indexer setter,
                // so both must use the same labels.
                var loLabels = LanguageHandler.AllText.Labels;
                // Passed as the attributes argument, this makes MyPropertyDescriptor.IsReadOnly
                // true, so the grid shows the value without letting it be edited.
                var loReadOnly = new Attribute[] { ReadOnlyAttribute.Yes };
                moAMEngine.AppHandler.DynamicSettings.RestoreFormSettings(this);
                Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + loLabels.T_Settings;
                Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
                btnClose.Text = loLabels.T_Close;
                stiSystem.Text = loLabels.T_System;
                stiSettings.Text = loLabels.T_Settings;
                stiServerLicense.Text = loLabels.T_License;
                // Must run before the grids are built, because it sets _VersionDB, State and the
                // licence fields they display; if no record is returned those fields keep their
                // defaults.
                GetDBInfoRecord();
                // Must run before the licence grid takes moUserInfoList as a property value.
                FillUserInfoList();

                var loSystem = new PropertyContainer(moAMEngine, moFrmMain);
                var loSystemSettings = moAMEngine.AppHandler.SystemSettings;
                loSystem.AddProperty(loLabels.T_Applicationversion, typeof(string), loLabels.T_Version, loLabels.T_ApplicationversionDescription, loReadOnly);
                loSystem[loLabels.T_Applicationversion] = PritaNex.Handler.AppVersion;
                loSystem.AddProperty(loLabels.T_Architecture, typeof(string), loLabels.T_Version, loLabels.T_ArchitectureDescription, loReadOnly);
                // Reports the bitness of the running process, not of the operating system.
                loSystem[loLabels.T_Architecture] = Environment.Is64BitProcess ? "64 Bit" : "32 Bit";
                loSystem.AddProperty(loLabels.T_VersionDB, typeof(string), loLabels.T_Version, loLabels.T_VersionDB, loReadOnly);
                loSystem[loLabels.T_VersionDB] = _VersionDB;
                loSystem.AddProperty(loLabels.T_ServiceURL, typeof(string), loLabels.T_General, loLabels.T_ServiceURLDescription, loReadOnly);
                loSystem[loLabels.T_ServiceURL] = loSystemSettings.ServerListenerPrefix;
                // Keys are label texts, so two directory labels with the same text would make this
                // initializer throw.
                var loDirectories = new Dictionary<string, string>
                {
                    { loLabels.T_StartupDir, PritaNex.Handler.ApplicationStartupDir },
                    { loLabels.T_UserDir, loSystemSettings.ResolvedUserDir },
                    { loLabels.T_TempDir, loSystemSettings.ResolvedApplicationTempDir },
                    { loLabels.T_LayoutDir, loSystemSettings.ResolvedApplicationLayoutDir },
                    { loLabels.T_DownloadDir, loSystemSettings.ResolvedApplicationDownloadDir },
                    { loLabels.T_LicenseDir, loSystemSettings.ResolvedApplicationLicenseDir },
                    { loLabels.T_AppTemplatesDir, loSystemSettings.ResolvedApplicationTemplatesDir },
                    { loLabels.T_CustomTemplatesDir, loSystemSettings.ResolvedCustomTemplatesDir },
                    { loLabels.T_AppReportsDir, loSystemSettings.ResolvedApplicationReportDir },
                    { loLabels.T_ContainerDir, loSystemSettings.ResolvedContainerDir }
                };
                // Each directory becomes a read-only text property in the directories category,
                // with its label serving as both name and description.
                foreach (KeyValuePair<string, string> loDirectory in loDirectories)
                {
                    loSystem.AddProperty(loDirectory.Key, typeof(string), loLabels.T_Directories, loDirectory.Key, loReadOnly);
                    loSystem[loDirectory.Key] = loDirectory.Value;
                }
                pgSystemSettings.SelectedObject = loSystem;

                // The initial values go through the indexer too; each setter writes only what
                // differs, so filling the grid changes nothing.
                var loUser = new PropertyContainer(moAMEngine, moFrmMain);
                var loUserSettings = moAMEngine.AppHandler.UserSettings;
                // The seven-argument overload sets a type converter; LanguageFileConverter turns
                // the field into a drop-down limited to the engine's language list.
                loUser.AddProperty(loLabels.T_Language, typeof(string), loLabels.T_General, loLabels.T_LanguageDescription, null, null, typeof(LanguageFileConverter));
                loUser[loLabels.T_Language] = loUserSettings.LanguageFile;
                loUser.AddProperty(loLabels.T_State, typeof(string), loLabels.T_General, loLabels.T_StateDescription, null, null, typeof(StateListConverter));
                // Shows the state read by GetDBInfoRecord; editing it later goes through the
                // indexer, which writes a changed state to the database.
                loUser[loLabels.T_State] = State;
                // Declared as ushort so the grid converts typed text to that type, which the
                // indexer setter then unboxes directly.
                loUser.AddProperty(loLabels.T_RefreshIntervall, typeof(ushort), loLabels.T_General, loLabels.T_RefreshIntervallDescription);
                loUser[loLabels.T_RefreshIntervall] = loUserSettings.RefreshIntervall;
                loUser.AddProperty(loLabels.T_RequestTimeout, typeof(ushort), loLabels.T_General, loLabels.T_RequestTimeoutDescription);
                loUser[loLabels.T_RequestTimeout] = loUserSettings.RequestTimeout;
                loUser.AddProperty(loLabels.T_ManagerTraceLog, typeof(bool), loLabels.T_Special, loLabels.T_ManagerTraceLogDescription);
                loUser[loLabels.T_ManagerTraceLog] = loUserSettings.ActivateManagerTrace;
                loUser.AddProperty(loLabels.T_ManualProxyAddress, typeof(string), loLabels.T_Proxy, loLabels.T_ManualProxyAddressDescription);
                loUser[loLabels.T_ManualProxyAddress] = loUserSettings.ManualProxyAddress;
                loUser.AddProperty(loLabels.T_BypassProxyOnLocal, typeof(bool), loLabels.T_Proxy, loLabels.T_BypassProxyOnLocalDescription);
                loUser[loLabels.T_BypassProxyOnLocal] = loUserSettings.BypassProxyOnLocal;
                // Matched case-insensitively against the added names, so the language row is the
                // one the grid selects first.
                loUser.DefaultProperty = loLabels.T_Language;
                pgUserSettings.SelectedObject = loUser;

                var loServer = new PropertyContainer(moAMEngine, moFrmMain);
                loServer.AddProperty(loLabels.T_LicenseDescription, typeof(string), loLabels.T_License, loLabels.T_LicenseDescription, loReadOnly);
                loServer[loLabels.T_LicenseDescription] = _ServerLicenseDescription;
                loServer.AddProperty(loLabels.T_Customer, typeof(string), loLabels.T_License, loLabels.T_CustomerDescription, loReadOnly);
                loServer[loLabels.T_Customer] = _BindingCustomer;
                loServer.AddProperty(loLabels.T_Vendor, typeof(string), loLabels.T_License, loLabels.T_VendorDescription, loReadOnly);
                loServer[loLabels.T_Vendor] = _BindingVendor;
                loServer.AddProperty(loLabels.T_Date, typeof(DateTime), loLabels.T_License, loLabels.T_LicenseDateDescription, loReadOnly);
                loServer[loLabels.T_Date] = _ServiceLicenseDate;
                // The editor argument attaches CustomCollectionEditor, which opens a reduced
                // collection dialog for the list of licensed users.
                loServer.AddProperty(loLabels.T_LicensedWinLogins, typeof(List<UserProperties>), loLabels.T_UserInfo, loLabels.T_WinLogins, null, typeof(CustomCollectionEditor), null);
                loServer[loLabels.T_LicensedWinLogins] = moUserInfoList;
                pgServerLicenseSettings.SelectedObject = loServer;
            }
            catch (Exception ex)
            {
                moLogger.Error("frmApplicationSettings_Load: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Appends one UserProperties per user record; a null result leaves the list empty and the
        /// licence grid shows an empty collection.
        /// </summary>
        private void FillUserInfoList()
        {
            Logging.TraceEnterMethods(this);
            List<UsersRecord> loUsers = moAMEngine.DAOReadAllUsers();
            if (loUsers != null)
            {
                foreach (UsersRecord loUser in loUsers)
                {
                    moUserInfoList.Add(new UserProperties(loUser));
                }
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Copies the database info record into the form's fields and the shared static fields; a
        /// null record changes nothing.
        /// </summary>
        private void GetDBInfoRecord()
        {
            Logging.TraceEnterMethods(this);
            DatabaseInfoRecord loRecord = moAMEngine.DAOReadDatabaseInfo();
            if (loRecord != null)
            {
                DBInfoRecord = loRecord;
                _BindingVendor = loRecord.BindingVendor;
                _BindingCustomer = loRecord.BindingCustomer;
                // The licence date must match day.month.year with a 24-hour time exactly; any
                // other text throws a FormatException, which the Load handler catches and reports.
                _ServiceLicenseDate = DateTime.ParseExact(loRecord.LicenseDate, "dd.MM.yyyy HH:mm:ss", null);
                _VersionDB = loRecord.Version;
                State = loRecord.State;
                _LicenseDescription = ApplicationLicense.Description();
                // The server row shows the application licence description with the word "Manager"
                // replaced by "Service".
                _ServerLicenseDescription = _LicenseDescription.Replace("Manager", "Service");
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Wraps one user record for the collection editor; the grid lists public properties only,
        /// so just UserName and Name appear there, while the internal fields keep the licence
        /// flags.
        /// </summary>
        private class UserProperties
        {
            private readonly string _Name = "";
            private readonly string _WinLogin = "";
            internal readonly Guid UserID;
            internal readonly bool Active;
            internal readonly bool LicenseAM;
            internal readonly bool LicenseAE;
            internal readonly bool AddInDKR;
            internal readonly bool AddInIstZeiten;
            internal readonly bool AddInPlanung;
            internal readonly UserLevelAE UserLevelAE;

            public UserProperties(UsersRecord poUR)
            {
                Logging.TraceEnterMethods(this);
                _Name = poUR.Name;
                _WinLogin = poUR.WinLogin;
                UserID = poUR.ID;
                Active = poUR.Active;
                LicenseAM = poUR.LicenseAM;
                LicenseAE = poUR.LicenseAE;
                // The three add-in flags come from the application licence, looked up by the
                // user's Windows login rather than from the record.
                AddInDKR = ApplicationLicense.DKRisLicensed(poUR.WinLogin);
                AddInIstZeiten = ApplicationLicense.TimeEntriesAreLicensed(poUR.WinLogin);
                AddInPlanung = ApplicationLicense.PlanningIsLicensed(poUR.WinLogin);
                UserLevelAE = poUR.UserLevelAE;
                Logging.TraceLeaveMethods(this);
            }

            public string UserName
            {
                get
                {
                    // Blank or whitespace names are reported as null, so the grid shows an empty
                    // cell instead of spaces.
                    if (string.IsNullOrWhiteSpace(_Name))
                        return null;

                    return _Name;
                }
            }

            /// <summary>
            /// Returns the Windows login, not the stored user name.
            /// </summary>
            public string Name
            {
                get { return _WinLogin; }
            }
        }

        /// <summary>
        /// Shows the licensed users in the standard collection dialog, reduced to a read-through
        /// list.
        /// </summary>
        private class CustomCollectionEditor : CollectionEditor
        {
            public CustomCollectionEditor(Type T) : base(T)
            {
            }

            protected override CollectionForm CreateCollectionForm()
            {
                Logging.TraceEnterMethods(this);
                CollectionForm cf = base.CreateCollectionForm();
                cf.Text = LanguageHandler.AllText.Labels.T_LicensedWinLogins;
                // The controls are addressed by position in the base dialog's control tree, so
                // each index depends on the layout that CollectionEditor builds.
                cf.Controls[0].Controls[0].Visible = false; // hide help
                cf.Controls[0].Controls[3].Text = LanguageHandler.AllText.Labels.T_WinLogins + ":"; // rename members label
                cf.Controls[0].Controls[7].Visible = false; // hide collection members label
                cf.Controls[0].Controls[1].Controls[0].Visible = false; // hide property group combo
                cf.Controls[0].Controls[1].Controls[1].Visible = false; // hide property group label
                cf.Controls[0].Controls[6].Controls[0].Visible = false; // hide subproperties
                Logging.TraceLeaveMethods(this);
                return cf;
            }

            /// <summary>
            /// Returning false disables removing entries, so the dialog cannot shrink the licensed
            /// user list.
            /// </summary>
            protected override bool CanRemoveInstance(object value)
            {
                return false;
            }

            /// <summary>
            /// Only one entry can be selected at a time.
            /// </summary>
            protected override bool CanSelectMultipleInstances()
            {
                return false;
            }
        }

        /// <summary>
        /// Returning true from both Supported and Exclusive makes the grid show a drop-down and
        /// accept only its entries, not free text.
        /// </summary>
        private class LanguageFileConverter : StringConverter
        {
            public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
            {
                return true;
            }

            public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
            {
                Logging.TraceEnterMethods(this);
                // The grid's context instance is the PropertyContainer being edited, whose engine
                // supplies the available language files.
                return new StandardValuesCollection(((PropertyContainer)context.Instance).moAMEngine.AppHandler.GetLanguageList());
            }

            public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
            {
                return true;
            }
        }

        /// <summary>
        /// Works like LanguageFileConverter, but the drop-down entries come from the engine's state
        /// list.
        /// </summary>
        private class StateListConverter : StringConverter
        {
            public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
            {
                return true;
            }

            public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
            {
                Logging.TraceEnterMethods(this);
                // Needs a container built with an engine; the form always passes one.
                return new StandardValuesCollection(((PropertyContainer)context.Instance).moAMEngine.AppHandler.GetStateList());
            }

            public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
            {
                return true;
            }
        }

        /// <summary>
        /// Gives the property grid a property set built at run time: AddProperty adds descriptors,
        /// GetProperties returns exactly those in the order added, and the values live in a
        /// Hashtable keyed by property name.
        /// </summary>
        private class PropertyContainer : ICustomTypeDescriptor
        {
            /// <summary>
            /// Public so the converters can reach the engine through the grid's context instance.
            /// </summary>
            public readonly Engine moAMEngine;
            private readonly frmMain moFrmMain;

            // Class to hold individual properties
            private class MyPropertyDescriptor : PropertyDescriptor
            {
                private readonly object _defaultValue;
                private readonly Type _propertyType;
                private readonly PropertyContainer _parent;

                /// <summary>
                /// Registered on this descriptor itself in the constructor; when fired it restores
                /// the default value.
                /// </summary>
                public void ValueChanged(object sender, EventArgs e)
                {
                    ResetValue(this);
                }

                public MyPropertyDescriptor(string name, Type type, Attribute[] attrs, PropertyContainer parent, object defaultValue) : base(name, attrs)
                {
                    Logging.TraceEnterMethods(this);
                    _defaultValue = defaultValue;
                    _propertyType = type;
                    _parent = parent;
                    AddValueChangedEvent();
                    Logging.TraceLeaveMethods(this);
                }

                public object DefaultValue
                {
                    get { return _defaultValue; }
                }

                /// <summary>
                /// Reset is offered only when a default was given and the current value differs
                /// from it; the form passes no defaults, so its grids never offer reset.
                /// </summary>
                public override bool CanResetValue(object component)
                {
                    if (_defaultValue == null)
                    {
                        return false;
                    }
                    return (!object.Equals(GetValue(component), _defaultValue));
                }

                private void AddValueChangedEvent()
                {
                    base.AddValueChanged(this, ValueChanged);
                }

                /// <summary>
                /// Reports the descriptor's own type, not PropertyContainer.
                /// </summary>
                public override Type ComponentType
                {
                    get { return GetType(); }
                }

                public override bool IsReadOnly
                {
                    // True only when the attributes given to AddProperty include
                    // ReadOnlyAttribute.Yes, as the form's read-only array does.
                    get { return Attributes.Matches(ReadOnlyAttribute.Yes); }
                }

                public override Type PropertyType
                {
                    get { return _propertyType; }
                }

                public override void ResetValue(object component)
                {
                    SetValue(component, _defaultValue);
                }

                /// <summary>
                /// With no default, a non-null value counts as changed; with a default, only a
                /// value unequal to it does.
                /// </summary>
                public override bool ShouldSerializeValue(object component)
                {
                    object value = GetValue(component);
                    if (_defaultValue == null && value == null)
                    {
                        return false;
                    }
                    return (!object.Equals(value, _defaultValue));
                }

                /// <summary>
                /// The component argument is ignored; reads and writes go to the owning container
                /// by name, so every descriptor acts on the one container it was created for.
                /// </summary>
                public override object GetValue(object component)
                {
                    return _parent[Name];
                }

                public override void SetValue(object component, object value)
                {
                    _parent[Name] = value;
                }
            }

            private MyPropertyDescriptor _defaultProperty;
            private readonly List<MyPropertyDescriptor> _properties = new List<MyPropertyDescriptor>();
            private readonly Hashtable _values = new Hashtable();

            /// <summary>
            /// Both parameters are optional, but the indexer setter and the converters use the
            /// engine, so a container without one only works for properties the setter ignores.
            /// </summary>
            public PropertyContainer(Engine poAMEngine = null, frmMain poFrmMain = null)
            {
                Logging.TraceEnterMethods(this);
                moAMEngine = poAMEngine;
                moFrmMain = poFrmMain;
                Logging.TraceLeaveMethods(this);
            }

            /// <summary>
            /// Reads the name without a null check, so it needs DefaultProperty to have been set to
            /// an existing name first.
            /// </summary>
            public string DefaultPropertyName
            {
                get { return _defaultProperty.Name; }
            }

            /// <summary>
            /// Every other overload ends here; empty category or description strings add no
            /// attribute, and any extra attributes are appended after the ones built from the
            /// arguments.
            /// </summary>
            public void AddProperty(string name, Type type, string category, string description, object defaultValue, Type editor, Type typeConverter, Attribute[] attributes)
            {
                Logging.TraceEnterMethods(this);
                var attrs = new List<Attribute>();

                if (!string.IsNullOrEmpty(category))
                {
                    attrs.Add(new CategoryAttribute(category));
                }

                if (!string.IsNullOrEmpty(description))
                {
                    attrs.Add(new DescriptionAttribute(description));
                }

                if (editor != null)
                {
                    attrs.Add(new EditorAttribute(editor, typeof(UITypeEditor)));
                }

                if (typeConverter != null)
                {
                    attrs.Add(new TypeConverterAttribute(typeConverter));
                }

                if (attributes != null)
                {
                    attrs.AddRange(attributes);
                }
                // Names are not checked for uniqueness; a second property with the same name would
                // share the first one's Hashtable entry.
                var pd = new MyPropertyDescriptor(name, type, attrs.ToArray(), this, defaultValue);
                 _properties.Add(pd);
                Logging.TraceLeaveMethods(this);
            }

            public void AddProperty(string name, Type type, string category, string description, object defaultValue, Type editor, Type typeConverter)
            {
                AddProperty(name, type, category, description, defaultValue, editor, typeConverter, null);
            }

            public void AddProperty(string name, Type type, string category, string description, object defaultValue)
            {
                AddProperty(name, type, category, description, defaultValue, null, null, null);
            }

            public void AddProperty(string name, Type type, string category, string description, object defaultValue, Attribute[] attributes)
            {
                AddProperty(name, type, category, description, defaultValue, null, null, attributes);
            }

            public void AddProperty(string name, Type type, string category, string description)
            {
                AddProperty(name, type, category, description, null, null, null, null);
            }

            public void AddProperty(string name, Type type, string category, string description, Attribute[] attributes)
            {
                AddProperty(name, type, category, description, null, null, null, attributes);
            }

            public void AddProperty(string name, Type type, string category)
            {
                AddProperty(name, type, category, null, null, null, null, null);
            }

            public void AddProperty(string name, Type type, string category, Attribute[] attributes)
            {
                AddProperty(name, type, category, null, null, null, null, attributes);
            }

            public void AddProperty(string name, Type type)
            {
                AddProperty(name, type, "", null, null, null, null, null);
            }

            public void AddProperty(string name, Type type, Attribute[] attributes)
            {
                AddProperty(name, type, "", null, null, null, null, attributes);
            }

            /// <summary>
            /// The Category overloads use the enum member name as the category text, e.g.
            /// Category.Behavior gives "Behavior".
            /// </summary>
            public void AddProperty(string name, Type type, Category category, string description, object defaultValue, Type editor, Type typeConverter, Attribute[] attributes)
            {
                AddProperty(name, type, category.ToString(), description, defaultValue, editor, typeConverter, attributes);
            }

            public void AddProperty(string name, Type type, Category category, string description, object defaultValue, Type editor, Type typeConverter)
            {
                AddProperty(name, type, category.ToString(), description, defaultValue, editor, typeConverter, null);
            }

            public void AddProperty(string name, Type type, Category category, string description, object defaultValue)
            {
                AddProperty(name, type, category.ToString(), description, defaultValue, null, null, null);
            }

            public void AddProperty(string name, Type type, Category category, string description, object defaultValue, Attribute[] attributes)
            {
                AddProperty(name, type, category.ToString(), description, defaultValue, null, null, attributes);
            }

            public void AddProperty(string name, Type type, Category category, string description)
            {
                AddProperty(name, type, category.ToString(), description, null, null, null, null);
            }

            public void AddProperty(string name, Type type, Category category, string description, Attribute[] attributes)
            {
                AddProperty(name, type, category.ToString(), description, null, null, null, attributes);
            }

            public void AddProperty(string name, Type type, Category category)
            {
                AddProperty(name, type, category.ToString(), null, null, null, null, null);
            }

            public void AddProperty(string name, Type type, Category category, Attribute[] attributes)
            {
                AddProperty(name, type, category.ToString(), null, null, null, null, attributes);
            }

            #region ICustomTypeDescriptor 

            /// <summary>
            /// These members all defer to TypeDescriptor with noCustomTypeDesc set to true, which
            /// returns the class's own metadata and avoids calling back into this descriptor; only
            /// properties, owner and default property are custom.
            /// </summary>
            private AttributeCollection GetAttributes()
            {
                return TypeDescriptor.GetAttributes(this, true);
            }

            AttributeCollection ICustomTypeDescriptor.GetAttributes()
            {
                return GetAttributes();
            }

            private string GetClassName()
            {
                return TypeDescriptor.GetClassName(this, true);
            }

            string ICustomTypeDescriptor.GetClassName()
            {
                return GetClassName();
            }

            private string GetComponentName()
            {
                return TypeDescriptor.GetComponentName(this, true);
            }

            string ICustomTypeDescriptor.GetComponentName()
            {
                return GetComponentName();
            }

            private TypeConverter GetConverter()
            {
                return TypeDescriptor.GetConverter(this, true);
            }

            TypeConverter ICustomTypeDescriptor.GetConverter()
            {
                return GetConverter();
            }

            private EventDescriptor GetDefaultEvent()
            {
                return TypeDescriptor.GetDefaultEvent(this, true);
            }

            EventDescriptor ICustomTypeDescriptor.GetDefaultEvent()
            {
                return GetDefaultEvent();
            }

            private object GetEditor(Type editorBaseType)
            {
                return TypeDescriptor.GetEditor(this, editorBaseType, true);
            }

            object ICustomTypeDescriptor.GetEditor(Type editorBaseType)
            {
                return GetEditor(editorBaseType);
            }

            private EventDescriptorCollection GetEvents()
            {
                return TypeDescriptor.GetEvents(this, true);
            }

            EventDescriptorCollection ICustomTypeDescriptor.GetEvents()
            {
                return GetEvents();
            }

            private EventDescriptorCollection GetEvents(Attribute[] attributes)
            {
                return TypeDescriptor.GetEvents(this, attributes, true);
            }

            EventDescriptorCollection ICustomTypeDescriptor.GetEvents(Attribute[] attributes)
            {
                return GetEvents(attributes);
            }

            private PropertyDescriptorCollection GetProperties()
            {
                // Only Properties that have been added should be shown
                return GetProperties(new Attribute[] { });
            }

            PropertyDescriptorCollection ICustomTypeDescriptor.GetProperties()
            {
                return GetProperties();
            }

            /// <summary>
            /// The attribute filter is ignored, so the grid always receives every added property.
            /// </summary>
            private PropertyDescriptorCollection GetProperties(Attribute[] attributes)
            {
                return new PropertyDescriptorCollection(Properties);
            }

            PropertyDescriptorCollection ICustomTypeDescriptor.GetProperties(Attribute[] attributes)
            {
                return GetProperties(attributes);
            }



            /// <summary>
            /// The container owns every value, so it is also the object the grid passes to GetValue
            /// and SetValue.
            /// </summary>
            private object GetPropertyOwner(PropertyDescriptor pd)
            {
                return this;
            }

            object ICustomTypeDescriptor.GetPropertyOwner(PropertyDescriptor pd)
            {
                return GetPropertyOwner(pd);
            }

            private PropertyDescriptor GetDefaultProperty()
            {
                return _defaultProperty;
            }

            PropertyDescriptor ICustomTypeDescriptor.GetDefaultProperty()
            {
                return GetDefaultProperty();
            }

            #endregion

            // This is the "Item" property for this class that 
            // stores each property's name and sets/gets its value
            // from a Hashtable.

            public object this[string name]
            {
                // Returns null for a name never set, since Hashtable yields null for a missing
                // key.
                get
                {
                    return _values[name];
                }
                set
                {
                    // The value is stored first for every name; only the names below also change
                    // engine state, and a name matching no label, such as a read-only system row,
                    // is just stored.
                    _values[name] = value;
                    if (name == LanguageHandler.AllText.Labels.T_Language)
                    {
                        // Compared as strings, with null treated as empty, so setting the current
                        // language again writes nothing.
                        if ((value.ToString() ?? "") != (moAMEngine.AppHandler.UserSettings.LanguageFile ?? ""))
                        {
                            moAMEngine.AppHandler.UserSettings.LanguageFile = value.ToString();
                        }
                    }
                    else if (name == LanguageHandler.AllText.Labels.T_State)
                    {
                        // Works out the new state: null becomes empty, a different text replaces
                        // it, and an equal text leaves it as it is.
                        var lcState = State;
                        if (value == null)
                        {
                            lcState = "";
                        }
                        else if ((value.ToString() ?? "") != (State ?? ""))
                        {
                            lcState = value.ToString();
                        }

                        // Only a real change is saved, e.g. from "A" to "B"; the static State, the
                        // shared record, the database row and the main form are then updated in
                        // that order, while null when the state is already empty changes nothing.
                        if ((lcState ?? "") != (State ?? ""))
                        {
                            State = lcState;
                            DBInfoRecord.State = lcState;
                            moAMEngine.DAOUpdateDatabaseinfo(DBInfoRecord);
                            moFrmMain.State = State;
                        }
                    }
                    else if (name == LanguageHandler.AllText.Labels.T_RefreshIntervall)
                    {
                        // Unboxing needs a boxed ushort exactly, which the grid supplies because
                        // the property was declared as ushort; the bool settings below rely on the
                        // same rule.
                        moAMEngine.AppHandler.UserSettings.RefreshIntervall = (ushort)value;
                    }
                    else if (name == LanguageHandler.AllText.Labels.T_RequestTimeout)
                    {
                        moAMEngine.AppHandler.UserSettings.RequestTimeout = (ushort)value;
                    }
                    else if (name == LanguageHandler.AllText.Labels.T_ManagerTraceLog)
                    {
                        moAMEngine.AppHandler.UserSettings.ActivateManagerTrace = (bool)value;
                    }
                    else if (name == LanguageHandler.AllText.Labels.T_ManualProxyAddress)
                    {
                        // A cleared address is stored as an empty string, which FormClosing then
                        // accepts without validation.
                        if (value == null)
                        {
                            moAMEngine.AppHandler.UserSettings.ManualProxyAddress = "";
                        }
                        else
                        {
                            moAMEngine.AppHandler.UserSettings.ManualProxyAddress = value.ToString();
                        }
                    }
                    else if (name == LanguageHandler.AllText.Labels.T_BypassProxyOnLocal)
                    {
                        moAMEngine.AppHandler.UserSettings.BypassProxyOnLocal = (bool)value;
                    }

                }
            }

            /// <summary>
            /// Returns a fresh array on each call, so callers cannot change the container's list
            /// through it.
            /// </summary>
            public PropertyDescriptor[] Properties
            {
                get
                {
                    PropertyDescriptor[] props = _properties.ToArray();
                    return props;
                }
            }

            public string DefaultProperty
            {
                get
                {
                    if (_defaultProperty != null)
                    {
                        return _defaultProperty.Name;
                    }
                    return null;
                }
                // Picks the first added property whose name equals the value ignoring case; no
                // match, or null, clears the default.
                set
                {
                    foreach (MyPropertyDescriptor pd in _properties)
                    {
                        if (pd.Name.Equals(value, StringComparison.CurrentCultureIgnoreCase))
                        {
                            _defaultProperty = pd;
                            return;
                        }
                    }
                    _defaultProperty = null;
                }
            }
        }

        /// <summary>
        /// Used only by the AddProperty overloads that take a category value, which turn the member
        /// name into the category text.
        /// </summary>
        public enum Category
        {
            Action,
            Appearance,
            Behavior,
            Data,
            Default,
            Design,
            DragDrop,
            Focus,
            Format,
            Key,
            Layout,
            Mouse,
            WindowStyle
        }
    }
}
