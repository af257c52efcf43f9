/*
 * Holds every text shown to the user as public string fields in a tree of nested classes rooted at
 * AllText, and turns a dotted key such as "Messages.Errors.T1_FileNotFound" into the matching
 * field's value at run time. GetValueByString passes the key to _GetValueByString, which uses
 * reflection to read one field per dot-separated segment. It starts at the AllText instance and
 * moves into the object held by each segment's field. A key that cannot be resolved comes back as
 * "NoKey:" followed by the key, so callers get text instead of null. The fields are public and
 * writable, so any code that assigns to them changes what later lookups return.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace TorroBex
{
    /// <summary>
    /// Verwaltung der sprachabhängigen Texte (Translations)
    /// </summary>
    public class LanguageHandler
    {
        /// <summary>
        /// Root of every lookup. Keys start with a field name of C_AllText (Specials, Messages,
        /// Labels, NodeStyles and so on), not with a nested class name such as C_AllMessages.
        /// Replacing this reference or any field below it changes all later results of
        /// GetValueByString.
        /// </summary>
        public C_AllText AllText = new C_AllText();
        /// <summary>
        /// Resolves one segment per call. With a dot, the part before the first dot names a public
        /// field of poObject, and that field's value becomes the root of a recursive call on the
        /// rest. Without a dot, the whole trimmed key names the field whose value is returned.
        /// Returns null as soon as a segment names no public field. Properties are not found
        /// because only GetField is used. Names match case-sensitively.
        /// </summary>
        private object _GetValueByString(object poObject, string KeyNameSpace)
        {
            // Stays null unless a field is found, and that null is what makes GetValueByString
            // substitute its NoKey text.
            object oTemp = null;

            oTemp = null;
            // Blanks around the key are dropped before the dot test and the field-name lookup. A
            // null key throws here.
            string sKeyNameSpace = KeyNameSpace.Trim();
            // Ist ein Punkt im eingegebenen Objektnamen enthalten
            if (sKeyNameSpace.IndexOf(".") + 1 != 0)
            {
                // Keeps only the first segment, e.g. "Messages" from
                // "Messages.Errors.T1_FileNotFound".
                sKeyNameSpace = sKeyNameSpace.Substring(0, sKeyNameSpace.IndexOf("."));
                // Checks that the segment is a public field of the current object's runtime type
                // before reading it. An unknown segment leaves oTemp null and ends the walk.
                if (poObject.GetType().GetField(sKeyNameSpace) != null)
                {
                    // Reads the field's value from this instance. For "Messages" on C_AllText this
                    // is the C_AllMessages object created by that field's initializer.
                    object stemp = poObject.GetType().InvokeMember(sKeyNameSpace, System.Reflection.BindingFlags.GetField, null, poObject, null);
                    // Recurses on everything after the first dot, here "Errors.T1_FileNotFound",
                    // with the object just read as the new root. Each call strips one segment
                    // until no dot is left. If the field read here holds null, the next call's
                    // GetType on it throws instead of returning null.
                    oTemp = _GetValueByString(stemp, KeyNameSpace.Substring(KeyNameSpace.IndexOf(".") + 1));
                }
            }
            // wenn nicht ist der aktuelle Elementname der Element-Name
            else
            {
                // Last segment, e.g. "T1_FileNotFound" looked up on the C_Errors instance.
                if (poObject.GetType().GetField(sKeyNameSpace) != null)
                {
                    // Returns the raw field value as object, so a leaf string keeps its leading
                    // '@' and any {0} items. A key that stops at an intermediate field, such as
                    // just "Messages", returns that branch object itself.
                    oTemp = poObject.GetType().InvokeMember(sKeyNameSpace, System.Reflection.BindingFlags.GetField, null, poObject, null);
                }
            }
            return oTemp;
        }

        public object GetValueByString(string KeyNameSpace)
        {
            object oResult = null;
            oResult = _GetValueByString(AllText, KeyNameSpace);
            // Null also comes back when the key's last field exists but holds null, so such a key
            // gets the same NoKey text as an unknown one.
            if (oResult == null)
            {
                // Appends the key as passed in, untrimmed, so the returned text shows exactly what
                // the caller asked for.
                oResult = @"NoKey:" + KeyNameSpace;
            }
            return oResult;
        }

        /// <summary>
        /// Top level of the text tree. Each field is one branch, and its field name is the first
        /// key segment. Every branch is created by a field initializer, so none is null on a new
        /// instance.
        /// </summary>
        public class C_AllText
        {
            public C_WordStyleTranslations WordStyleTranslation = new C_WordStyleTranslations();
            public C_CharacterStyleTranslations CharWordStyleTranslation = new C_CharacterStyleTranslations();
            public C_DefaultNodeStyles NodeStyles = new C_DefaultNodeStyles();
            public C_ToolTips ToolTips = new C_ToolTips();
            public C_AllProperties Properties = new C_AllProperties();
            public C_AllMessages Messages = new C_AllMessages();
            public C_AllLabels Labels = new C_AllLabels();
            public C_Specials Specials = new C_Specials();

            /// <summary>
            /// Values kept alongside the texts and reached by key, e.g.
            /// "Specials.T_TimeStampFormat" and "Specials.T_TemplateLanguage".
            /// </summary>
            public class C_Specials
            {
                /// <summary>
                /// After the leading '@', the text uses .NET custom date-time specifiers: two-digit
                /// day and month, four-digit year, then 24-hour hours, minutes and seconds.
                /// </summary>
                public string T_TimeStampFormat = "@dd.MM.yyyy HH:mm:ss";
                public string T_TemplateLanguage = "@DE";
            }
            /// <summary>
            /// Message texts grouped by kind, keyed as "Messages.&lt;group&gt;.&lt;entry&gt;", e.g.
            /// "Messages.Questions.T_OpenCreatedFile". Each of the four groups has its own
            /// T2_Dummy, and each resolves separately under its own group path.
            /// </summary>
            public class C_AllMessages
            {
                public C_Questions Questions = new C_Questions();
                public C_Errors Errors = new C_Errors();
                public C_Informations Informations = new C_Informations();
                public C_Warnings Warnings = new C_Warnings();

                /// <summary>
                /// Texts worded as questions to the user.
                /// </summary>
                public class C_Questions
                {
                    /// <summary>
                    /// In this class and the other message groups, wherever a text contains format
                    /// items, the digit after T equals their count. T2_Dummy holds {0} and {1}, and
                    /// the T_ entries hold none.
                    /// </summary>
                    public string T2_Dummy = "@Dummy Text '{0}' und '{1}'?";
                    public string T_DeleteNoteFromDocumentStructure = "@Notiz aus der Dokumentenstruktur entfernen?";
                    public string T_DeleteNoteFromDataStructure = "@Notiz aus der Datenstruktur entfernen?";
                    public string T_DeleteNoteFromDialogStructure = "@Notiz aus der Erfassungsstruktur entfernen?";
                    public string T_DeleteElemtsFromDocumentStructure = "@Möchten Sie die ausgewählten Elemente in der Dokumentstruktur wirklich löschen?";
                    public string T_DeleteElemtsFromDataStructure = "@Möchten Sie die ausgewählten Elemente in der Datenstruktur wirklich löschen?";
                    public string T_DeleteElemtsFromDialogStructure = "@Möchten Sie die ausgewählten Elemente in der Erfassungsstruktur wirklich löschen?";
                    public string T_OpenDownloadedContainerFile = "@Möchten Sie den heruntergeladenen Prüfcontainer jetzt öffnen?";
                    public string T_OpenCreatedWordDocument = "@Möchten Sie das erzeugte Dokument jetzt öffnen?";
                    public string T_OpenCreatedFile = "@Möchten Sie die Datei jetzt öffnen?";

                }
                /// <summary>
                /// Informational texts, keyed as "Messages.Informations.&lt;entry&gt;".
                /// </summary>
                public class C_Informations
                {
                    public string T_LicenseIsOutOfDate = "@Ihre Lizenz ist abgelaufen.";
                    public string T1_LicenseExpireInDays = "@Ihre Lizenz läuft in {0} Tagen ab.";
                    public string T2_Dummy = "@Dummy Text '{0}' und '{1}'?";
                    public string T_FileTypeNotSupported = "@Dateityp wird nicht unterstützt!";
                    /// <summary>
                    /// {0} takes the number of exported signatures and {1} the number of functions
                    /// left out for lack of a signature. For example, 12 and 3 fill the two slots
                    /// in that order.
                    /// </summary>
                    public string T2_SignaturesExported = "@Es wurden {0} Signaturen exportiert. {1} Funktionen ohne Signatur wurden nicht exportiert.";
                    public string T1_ValueIsOptional = "@Dieser Wert ist optional. Wenn kein Wert erfasst wird, dann wird der Wert '{0}' angenommen.";

                    public string T_ProxyLoginFailed = "@T_ProxyLoginFailed";
                    public string T_ProxyLoginSuceeded = "@T_ProxyLoginSuceeded";
                    public string T3_GenerellProxyErrorMsg = "@T3_GenerellProxyErrorMsg";
                    public string T4_ServiceSystemProxyError = "@T4_ServiceSystemProxyError";
                    public string T5_ServiceManualProxyError = "@T5_ServiceManualProxyError";
                    public string T3_UpdateNotifierSystemProxyError = "@T3_UpdateNotifierSystemProxyError";
                    public string T5_UpdateNotifierManualProxyError = "@T5_UpdateNotifierManualProxyError";
                    public string T1_TimeOutHint_SERVICE = "@T1_TimeOutHint_SERVICE";
                    public string T1_TimeOutHint_UPDATENOTIFIER = "@T1_TimeOutHint_UPDATENOTIFIER";
                    public string T2_TimeOutHint_PROXY = "@T2_TimeOutHint_PROXY";
                    public string T1_ProxyHint_403 = "@T1_ProxyHint_403";
                    public string T1_ProxyHint_404 = "@T1_ProxyHint_404";
                    public string T_ProxyHint_11001 = "@T_ProxyHint_11001";
                    public string T1_ProxyHint_4 = "@T1_ProxyHint_4";
                    public string T1_UpdateNotifierProxyLoginQuestion = "@T1_UpdateNotifierProxyLoginQuestion";
                    public string T1_ServiceProxyLoginInfo = "@T1_ServiceProxyLoginInfo";
                    public string T3_ServiceProxyLoginFailed = "@T3_ServiceProxyLoginFailed";
                    public string T2_UpdateNotifierProxyLoginFailed = "@T2_UpdateNotifierProxyLoginFailed";
                    public string T1_UpdateNotifierProxyTLoginRejected = "@T1_UpdateNotifierProxyTLoginRejected";
                    public string T_DownloadingFile = "@Datei wird heruntergeladen";

                    /// <summary>
                    /// {0} takes the URL. {1} sits directly between the two sentences with no
                    /// space, so whatever is passed there is all that separates them.
                    /// </summary>
                    public string T2_UpdateServer404 = "@Der dorvitec-UpdateServer konnte nicht unter der Url '{0}' gefunden werden.{1}Bitte korrigieren Sie den Eintrag '<UpdateBaseURL>' in der Datei 'SystemConfig.xml' im Programmverzeichnis.";
                }
                /// <summary>
                /// Error texts, keyed as "Messages.Errors.&lt;entry&gt;".
                /// </summary>
                public class C_Errors
                {
                    public string T2_Dummy = "@Dummy Text '{0}' und '{1}'?";
                    /// <summary>
                    /// The escaped quotes put literal quotation marks into the text, and {0} sits
                    /// between the two sentences with no space around it.
                    /// </summary>
                    public string T1_WrongSystemConfig = "@Die SystemConfig.xml im Programmverzeichnis ist NICHT für den \"dorvitec auditEditor\" gedacht {0}Das Programm wird nun beendet";
                    public string T_DOTXFileDoesNotExists = "@Die angegeben DOTX existiert nicht!";
                    public string T1_FileNotFound = "@Die Datei '{0}' wurde nicht gefunden.";
                    public string T1_IntegritySealFailed = "@Das Integritätssiegel konnte nicht erstellt werden: {0}";
                }
                /// <summary>
                /// Texts for the container integrity check, keyed as
                /// "Messages.Warnings.&lt;entry&gt;". Only T1_IntegrityCheckFailed takes an
                /// argument.
                /// </summary>
                public class C_Warnings
                {
                    public string T2_Dummy = "@Dummy Text '{0}' und '{1}'?";
                    public string T_IntegrityCaption = "@Integritätsprüfung";
                    public string T_IntegritySealMissing = "@Der Prüfcontainer enthält kein Integritätssiegel. Er wurde möglicherweise außerhalb des auditEditors verändert.";
                    public string T_IntegritySealInvalid = "@Der Prüfcontainer wurde seit der letzten Speicherung im auditEditor außerhalb des auditEditors verändert.";
                    public string T1_IntegrityCheckFailed = "@Das Integritätssiegel konnte nicht geprüft werden: {0}";
                    public string T_IntegrityAffectedEntries = "@Betroffene Einträge:";
                    public string T_IntegrityOpenAnyway = "@Möchten Sie den Prüfcontainer trotzdem öffnen?";
                }
            }
            public class C_AllLabels
            {
                public string T_Application = "@Anwendung";
                public string T_Left = "@Links";
                public string T_Right = "@Rechts";
                public string T_Center = "@Zentriert";
                public string T_License = "@Lizenz";

                public string T_SetAllProperties = "@Alle überschreiben";
                public string T_Prepare = "@Vorbereiten";
                public string T_Open = "@Öffnen";
                public string T_DownloadFile = "@Container herunterladen";
                public string T_Apply = "@Anwenden";
                public string T_OK = "@OK";                
                public string T_Set = "@Setzen";
                public string T_Save = "@Speichern";
                public string T_Abort = "@Abbrechen";
                public string T_Reset = "@Zurücksetzen";
                // Assesment
                public string T_Vendor = "@Hersteller";
                public string T_Customer = "@Kunde";
                public string T_Planning = "@Planung";
                public string T_Subject = "@Gegenstand";
                public string T_Assessment = "@Prüfung";
                public string T_Annotation = "@Annotation";
                public string T_Start = "@Start";
                public string T_End = "@Ende";
                public string T_Activate = "@Aktivieren";
                public string T_Activated = "@Aktiviert";
                public string T_Deactivate = "@Anhalten";
                public string T_Deactivated = "@Angehalten";
                public string T_Progress = "@Fortschritt";
                public string T_Completed = "@Erledigt";
                public string T_ImportAssigned = "@Importiert";
                public string T_Unassigned = "@Offen";
                public string T_UserAssigned = "@Erfasst";
                public string T_OptionalAssigned = "@Optional";

                public string T_Export = "@Export";
                public string T_ExportValues = "@Werte exportieren";
                public string T_ExportNotes = "@Notizen exportieren";
                public string T_ExportAdaptionsFlags = "@Ausblendungen exportieren";
                public string T_ExportAdaptionsNodes = "@Abschnitte exportieren";
                public string T_ExportPermissions = "@Berechtigungen exportieren";
                public string T_ExportPredictionEfforts = "@Aufwandsschätzungen exportieren";
                public string T_ExportExternalReferences = "@Referenzen exportieren";
                
                public string T_SetTableFormats = "@Tabellenformate setzen";

                public string T_Maintenance = "@Wartung";
                public string T_dorvitecForum = "@dorvitec Forum";
                public string T_TeamViewer = "@TeamViewer";
                public string T_GetLogfiles = "@Logdateien herunterladen";
                public string T_ExportSignatures = "@Signaturen exportieren";
                public string T_Special = "@Spezial";
                public string T_General = "@Allgemein";
                public string T_Cleanup = "@Bereinigung";

                public string T_CreateWordDocument = "@Word-Bericht erstellen";
                
                public   string T_Import = "@Import";
                public   string T_ImportValues = "@Werte importieren";
                public   string T_ImportNotes = "@Notizen importieren";
                public   string T_ImportAdaptionFlags = "@Ausblendungen importieren";
                public   string T_ImportAdaptionNodes = "@Abschnitte importieren";
                public   string T_ImportPermissions = "@Berechtigungen importieren";
                public   string T_ImportPredictionEfforts = "@Aufwandsschätzungen importieren";
                public   string T_ImportExternalReferences = "@Referenzen importieren";
                public string T_Close = "@Schließen";

                public string T_AuditManager = "@Audit Manager";
                public string T_AuditEditor = "@Audit Editor";
                
                /// <summary>
                /// Unlike the entries around them, this text, T_SelectChapter and
                /// T_SelectPositionMarker have no leading '@'. Lookups return them exactly as
                /// written.
                /// </summary>
                public string T_SelectDokumentTemplate = "Dokumentvorlage auswählen";

                public string T_SaveDocument = "@Dokument speichern";
                public string T_SelectChapter = "Kapitel auswählen";
                public string T_SelectPositionMarker = "Positionsmarke auswählen";

                public string T_Dummy = "@Dummy Label";
                public string T_Copy = "@Kopieren";
                public string T_Paste = "@Einfügen";
                public string T_Cut = "@Ausschneiden";
                public string T_Clipboard = "@Zwischenablage";


                public string T_Structure = "@Struktur";
                public string T_SaveLayout = "@Anordnung speichern";
                public string T_More = "@Mehr";
                public string T_ShowWorkspaces = "@Einblenden";
                public string T_LoadLayout = "@Anordnung laden";
                public string T_ResetLayout = "@Anordnung zurücksetzen";
                public string T_TurnOffFreezeLayout = "@Anordnen erlauben";
                public string T_Workspaces = "@Arbeitsbereiche";

                public string T_View = "@Ansicht";
                public string T_DirectLayoutInput = "@Erfassung";
                public string T_DirectLayoutReport = "@Bericht";

                public string T_NumericVariable = "@Nummerisch";
                public string T_StringVariable = "@Text";
                public string T_BooleanVariable = "@Ja/Nein";
                public string T_DateVariable = "@Datum";
                public string T_NumericFunction = "@Nummerisch";
                public string T_StringFunction = "@Text";
                public string T_BooleanFunction = "@Ja/Nein";
                public string T_DateFunction = "@Datum";

                public string T_Subjects = "@Gegenstände";
                public string T_Annotations = "@Annotatioinen";
                public string T_Plannings = "@Planungen";
                public string T_Surveys = "@Prüfungen";
                public string T_Survey = "@Prüfung";
                public string T_Properties = "@Eigenschaften";
                public string T_TimeEntries = "@Ist-Zeiten";
                public string T_EditTimeEntries = "@Ist-Zeiten erfassen";
                public string T_EditTimeEntry = "@Ist-Zeit erfassen";
                public string T_Input = "@Eingabe";
                public string T_MatrixInput = "@Erfassungsmatrix";
                public string T_EffortPrediction = "@Aufwandsschätzung";
                public string T_CustomTable = "@Benutzerdefinierte Tabelle";
                public string T_ReferenceChart = "@Diagramm referenzieren";
                public string T_InsertImage = "@Bild einfügen";
                public string T_SelectImage = "@Bild auswählen";
                public string T_Wizard = "@Erfassung";
                public string T_Preview = "@Vorschau";
                public string T_Attachments = "@Anhänge";
                public string T_AddAttachment = "@Anhang hinzufügen";
                public string T_Output = "@Ausgabe";
                public string T_JumpPoints = "@Suchergebnisse";
                public string T_SearchTerm = "@Suchbegriff";
                public string T_Search = "@Suche";
                public string T_SearchByTime = "@Änderungen im Zeitraum suchen";
                public string T_SearchText = "@Text suchen";
                public string T_SearchQuestions = "@Fragen suchen";
                public string T_SearchResults = "@Suchergebnisse";
                public string T_AdvancedSearch = "@Erweitert";
                public string T_RegexSearch = "@Regex";
                public string T_Dependencies = "@Verwendungen";
                public string T_TreeValues = "@Erfassungswerte";
                public string T_Undo = "@Rückgängig";
                public string T_Notes = "@Notizen";
                public string T_Note = "@Notiz";
                public string T_Users = "@Benutzer";
                public string T_User = "@Benutzer";
                public string T_System = "@System";
                public string T_Template = "@Vorlage";
                public string T_LicenseGoupe = "@Lizenzgruppe";
                public string T_Templates = "@Vorlagen";
                public string T_Exit = "@Beenden";

                public string T_DataSet = "@Datenset";
                public string T_DataGroup = "@Datengruppe";
                public string T_DataGroups = "@Datengruppen";

                public string T_Document = "@Dokument";
                public string T_Documents = "@Dokumente";

                public string T_Bookmark = "@Lesezeichen";

                public string T_CompileClasses = "@Kompilieren";
                public string T_Compiler = "@Compiler";
                public string T_Root = "@Hauptelement";
                public string T_Next = "@Nächster";
                public string T_Previous = "@Vorheriger";
                public string T_Errors = "@Fehler";
                public string T_Error = "@Fehler";
                public string T_ServerInformation = "@Server-Info";

                public string T_InputNext = "@Nächsten erfassen";
                public string T_NavigateToAllQuestions = "@Alle Werte ansteuern";

                public string T_TreeMode = "@Modus";
                public string T_Reporter = "@Erfasser";
                public string T_Manager = "@Überarbeiter";
                public string T_Developer = "@Entwickler";
                public string T_RevisionAnchor = "@Revisionsanker";

                public    string T_Chapter = "@Kapitel";
                public    string T_Screen = "@Screen";
                public    string T_ScreenGroup = "@Abschnitt";
                public    string T_Label = "@Beschriftung";
                public    string T_InputPanel = "@Erfassung";
                public    string T_Section = "@Bereich";
                public    string T_Paragraph = "@Absatz";
                public    string T_If = "@Wenn";
                public    string T_ValueReference = "@Wert";
                public    string T_VariableReference = "@Variable";
                public    string T_FunctionReference = "@Funktion";
                public    string T_PageBreak = "@Seitenumbruch";
                public    string T_LineBreak = "@Zeilenumbruch";
                public    string T_TableOfContents = "@Inhaltsverzeichnis";
                public    string T_TableOfFigures = "@Beschriftungsverzeichnis";
                public    string T_Tabulator = "@Tabulator";
                public    string T_Textblock = "@Textblock";
                public    string T_Footnote = "@Fußnote";
                public    string T_Else = "@Sonst";
                public    string T_Folder = "@Ordner";
                public    string T_PositionMarker = "@Positionsmarker";
                public    string T_Chart = "@Diagramm";
                public    string T_Charts = "@Diagramme";
                public    string T_ChartSeries = "@Datenreihe";
                public    string T_ChartDatapoint = "@Datenpunkt";
                public    string T_Build = "@Erzeugen";
                public    string T_BuildAll = "@Alles erzeugen";
                public    string T_BuildWordReport = "@Word-Bericht erstellen";
                public    string T_CancelBuild = "@Erstellung abbrechen";
                public    string T_Table = "@Tabelle";
                public    string T_TableRow = "@Zeile";
                public    string T_TableColumn = "@Spalte";
                public    string T_TableCell = "@Zelle";
                public    string T_ExportToWord = "@Nach Word ausgeben";
                public    string T_ExportToExcel = "@Nach Excel ausgeben";
                public    string T_ExportToPDF = "@Nach PDF ausgeben";
                public    string T_ExportToHTML = "@Nach HTML ausgeben";
                public    string T_Picture = "@Bild";
                public    string T_Content = "@Inhalt";
                public    string T_Controling = "@Steuerung";
                public    string T_Variable = "@Variable";
                public    string T_Function = "@Funktion";
                public    string T_AddValueReference = "@Wert referenzieren";
                public    string T_DatatypeText = "@Text";
                public    string T_DatatypeNumeric = "@Zahl";
                public    string T_DatatypeDateTime = "@Datum/Uhrzeit";
                public    string T_DatatypeBoolean = "@Ja/Nein";
                public    string T_AddClass = "@Klasse hinzüfugen";
                public    string T_AddVariable = "@Variable hinzufügen";
                public    string T_AddFunction = "@Funktion hinzufügen";
                public    string T_AddElement = "@Element einfügen";

                public string T_AssessmentCreate = "@Erstellen";
                public string T_AssessmentActivate = "@Aktivieren";
                public string T_AssessmentDeactivate = "@Anhalten";
                public string T_AssessmentDelete = "@Löschen";

                public string T_SubjectCreate = "@Erstellen";
                public string T_SubjectEdit = "@Bearbeiten";
                public string T_SubjectDelete = "@Löschen";

                public string T_TemplateImport = "@Importieren";
                public string T_TemplateExport = "@Exportieren";
                public string T_TemplateDelete = "@Löschen";
                public string T_TemplateUpdate = "@Aktualisieren...";

                public string T_UserCreate = "@Erstellen";
                public string T_UserEdit = "@Bearbeiten";
                public string T_UserDelete = "@Löschen";

                public string T_Online = "@Verbunden";
                public string T_Offline = "@Getrennt";

                public string T_Status = "@Status";
                public string T_Type = "@Typ";
                public string T_Name = "@Name";
                public string T_Username = "@Benutzername";
                public string T_Password = "@Passwort";
                public string T_Description = "@Beschreibung";
                public string T_IdentifierName = "@Bezeichnung";
                public string T_CreateDate = "@Erstellt am";
                public string T_ModifyDate = "@Geändert am";
                public string T_Icon = "@Symbol";
                public    string T_Count = "@Anzahl";
                public string T_LastLogin = "@Letzte Anmeldung";
                public string T_Version = "@Version";
                public string T_Create = "@Erstellen";
                public string T_Delete = "@Entfernen";
                public string T_Edit = "@Bearbeiten";
                public string T_Refresh = "@Aktualisieren";
                public string T_Add = "@Hinzufügen";
                public string T_Rename = "@Umbenennen";
                public  string T_MoveUp = "@Nach oben";
                public  string T_MoveDown = "@Nach unten";
                public  string T_URL = "@URL";
                public  string T_Files = "@Dateien";
                public  string T_Program = "@Programm";


                public string T_Individualizations = "@Abschntt";
                public string T_EditAdaptionBlock = "@Abschnitt überarbeiten";
                public string T_ExternalReferences = "@Referenzen";
                public string T_Flags = "@Ausblendungen";
                public string T_MultiPropertiesEdit = "@Mehrfachbearbeitung";
                public string T_EditNote = "@Notiz erfassen";
                public string T_DeleteNote = "@Notiz entfernen";
                public string T_EditReferences = "@Referenzen bearbeiten";
                public string T_Day = "@Tag";
                public string T_Week = "@Woche";
                public string T_Month = "@Monat";
                public string T_Year = "@Jahr";
                public string T_TimeLine = "@Zeitlinie";
                public string T_ListPoint = "@Listenpunkt";
                public string T_TextOverload = "@Dynamischer Text";
                public string T_FormatOverload = "@Format übersteuern";
                public string T_BlockLabel = "@Beschriftung";

                public string T_DocumentTree = "@Dokumentstruktur";
                public string T_DataTree = "@Datenstruktur";
                public string T_DialogTree = "@Erfassungsstruktur";
                public string T_TableTree = "@Tabellen";
                public string T_Home = "@Start";
                public string T_File = "@Datei";
                public string T_SelectFile = "@Datei auswählen";
                public string T_Data = "@Daten";
                public string T_Container = "@Container";
                public string T_ContainerNew = "@Neu";
                public string T_ContainerOpen = "@Öffnen";
                public string T_ContainerSave = "@Speichern";
                public string T_ContainerSaveAs = "@Speichern unter";
                public string T_LastOpened = "@zuletzt verwendet:";
                public string T_ContainerClose = "@Schließen";
                public string T_SendData = "@Daten senden";
                public string T_ReceiveData = "@Daten empfangen";
                public string T_SyncAllData = "@Daten senden/empfangen";
                public string T_CheckOut = "@Prüfcontainer herunterladen...";
                public string T_Settings = "@Einstellungen";
                public string T_ContainerFile = "@Container";
                public string T_TemplateFile = "@Vorlage";
                public string T_VariableAssignment = "@Wertzuweisung";
                public string T_Value = "@Wert";
                public string T_Values = "@Werte";
                public string T_EnterValue = "@Eingabe";
                public string T_ValueNotAssigned = "@Wert nicht zugewiesen [NA]";
                public string T_Yes = "@Ja";
                public string T_No = "@Nein";
                public string T_AssessmentContainer = "@Prüfcontainer";
                public string T_DownloadAssessmentContainer = "@Prüfcontainer herunterladen";
                public string T_Download = "@Herunterladen";
                public string T_Permissions = "@Berechtigungen";
                public string T_Training = "@Schulung";
                public string T_TrainingParticipants = "@Teilnehmer";
                public string T_Notification = "@Nachricht";
                public string T_ProxyLogon = "@ProxyLogOn";
                public string T_Test = "@Test";
                public string T_AuthInfos = "@AuthInfos";
                public string T_SaveCredentials = "@SaveCredentials";
                public string T_CreateReport = "@Create Report";
                public string T_ContainerReport = "@Containerbericht";
                public string T_Report = "@Bericht";
                public string T_AssessmentProgress = "@Prüfungsfortschritt";
                public string T_AssessmentForActivatedProgress = "@Prüfungsfortschritt für aktivierte Fragen";
                /// <summary>
                /// The '#' here and in the following count labels is literal text. None of these
                /// labels contains a format item.
                /// </summary>
                public string T_NumQuestions = "@# Fragen";
                public string T_NumUsers = "@# Prüfer";
                public string T_AssignmentProgress = "@Erfassungsfortschritt";
                public string T_AssessmentTimeframe = "@Prüfungszeitraum";
                public string T_AssessmentInfo = "@Prüfungsinformationen";
                public string T_DetailsReport = "@Detailbericht";
                public string T_LicensedUsers = "@Lizensierte Benutzer";
                public string T_Identity = "@Identität";
                public string T_CreatedBy = "@Erstellt von";
                public string T_CreatedAt = "@Erstellt am";
                public string T_Date = "@Datum";
                public string T_WinLogin = "@Windows-Login";
                public string T_ReporterUser = "@Prüfer";
                public string T_Information = "@Information";
                public string T_NumActiveQuestions = "@# Aktivierte Fragen";
                public string T_NumOptionalQuestions = "@# Optionale Fragen";
                public string T_NumAssignedQuestions = "@# Zugeordete Fragen";
                public string T_TemplateInfo = "@Vorlageninformationen";
                public string T_Unnamed = "@unbenannt";

                public string T_ResultNumber = "@Ergebins (numerisch)";
                public string T_ResultDate = "@Ergebins (Datum)";
                public string T_FunctionBool = "@Funktion (Ja/Nein)";
            }
            /// <summary>
            /// Three groups keyed as "Properties.Category.&lt;entry&gt;",
            /// "Properties.Description.&lt;entry&gt;" and "Properties.DisplayName.&lt;entry&gt;".
            /// Each holds only T_Dummy, so any other entry name under them resolves to the NoKey
            /// text.
            /// </summary>
            public class C_AllProperties
            {
                public C_Category Category = new C_Category();
                public C_Description Description = new C_Description();
                public C_DisplayName DisplayName = new C_DisplayName();

                public class C_Category
                {
                    public string T_Dummy = "@Dummy";
                }
                public class C_DisplayName
                {
                    public string T_Dummy = "@Dummy";
                }
                public class C_Description
                {
                    public string T_Dummy = "@Dummy";
                }
            }
            /// <summary>
            /// Longer hover texts keyed as "ToolTips.&lt;entry&gt;". Some entry names, such as
            /// T_DocumentTree, T_Wizard and T_Preview, also exist under Labels, and the group
            /// segment decides which text is returned.
            /// </summary>
            public class C_ToolTips
            {
                public string T_Dummy = "@Dummy Tooltip";
                public string T_OpenTeamViewer = "@Öffnet eine Anwendung zur Fernwartung.";

                public string T_ExportSignatures = "@Exportiert alle Funktions-Signaturen des geöffneten Containers inklusive der Funktionstexte in eine Datei für den SignatureCollector.";
                public string T_GetLogfiles = "@Speichert die aktuellen Logdateien des auditEditors in eine Zip-Datei und zeigt diese für den Versand an.";
                public string T_dorvitecForum = "@Öffnet das dorvitec Forum im Web.";

                public    string T_FollowParameter = "@Springt den ausgewählten Funktionsparameter in der zugehörigen Struktur an.";
                public    string T_DocumentTree = "@Dieser Bereich zeigt den Strukturaufbau für den zu erstellenden Bericht an.";
                public    string T_DialogTree = "@Dieser Bereich zeigt den Strukturaufbau der zu erfassenden Fragen an.";
                public    string T_ClassTree = "@Dieser Bereich zeigt den Ablagebereich der erfassten Daten sowie Auswertungsfunktionen an.";
                public    string T_Wizard = "@Dieser Bereich dient zur Beantwortung einzelner Fragen.";
                public    string T_Preview = "@Dieser Bereich zeigt den Bericht oder der Prüfungsstatus an";
                public    string T_SearchResults = "@Dieser Bereich zeigt alle Suchergebisse an";
                public    string T_Properties = "@Dieser Bereich zeigt alle Einstellungen für ein ausgewähltes Element an";

            }
            /// <summary>
            /// Style names reached through the field name, as "NodeStyles.&lt;entry&gt;", not
            /// through C_DefaultNodeStyles. None has a leading '@'. T_ChapterNode and
            /// T_CustomerStyleOverloadNode hold the named tokens {Level} and {Number}. These are
            /// not composite-format indexes, so string.Format on them throws FormatException. A
            /// plain text replace of "{Level}" with "2" gives "Überschrift2".
            /// </summary>
            public class C_DefaultNodeStyles
            {
               public string T_ChapterNode = "Überschrift{Level}";
               public string T_ParagraphNode = "Standard";
               public string T_ChartNode = "Diagramm";
               public string T_ImageNode = "Bild";
               public string T_TableNode = "Tabellenraster";
               public string T_TableCellNode = "Standard";
               public string T_ListNode = "Spiegelpunkt";
               public string T_TOCNode = "Verzeichnis2";
               public string T_TOFNode = "Abbildungsverzeichnis";
               public string T_CustomerStyleOverloadNode = "Kundenformat{Number}";
               public string T_OFDefaultBlockLabelNode = "Beschriftung";
            }
            /// <summary>
            /// Reached as "WordStyleTranslation" from C_AllText. Its two lists are properties, and
            /// GetValueByString looks up only fields, so "WordStyleTranslation.T_WordStyleNames"
            /// returns the NoKey text. Both lists are null until something assigns them.
            /// </summary>
            public class C_WordStyleTranslations
            {
                private List<string> _WordStyleNames;
                public List<string> T_WordStyleNames
                {
                    get { return _WordStyleNames; }
                    set { _WordStyleNames = value; }
                }
                private List<string> _DisplayStyleNames;
                public List<string> T_DisplayStyleNames
                {
                    get { return _DisplayStyleNames; }
                    set { _DisplayStyleNames = value; }
                }
            }
            /// <summary>
            /// Same shape as C_WordStyleTranslations, but its key segment is the field name
            /// CharWordStyleTranslation. Its lists also start null and are likewise out of reach of
            /// key lookups, because they are properties.
            /// </summary>
            public class C_CharacterStyleTranslations
            {
                private List<string> _CharWordStyleNames;
                public List<string> T_CharWordStyleNames
                {
                    get { return _CharWordStyleNames; }
                    set { _CharWordStyleNames = value; }
                }
                private List<string> _CharDisplayStyleNames;
                public List<string> T_CharDisplayStyleNames
                {
                    get { return _CharDisplayStyleNames; }
                    set { _CharDisplayStyleNames = value; }
                }

            }
        }
    }
}
