/*
 * Holds every user-visible text of the program as public string fields in a tree of nested
 * classes, and looks up dotted key paths in that tree by reflection. Constructing a
 * LanguageHandler creates one C_AllText whose group fields (ToolTips, Properties, Messages,
 * Labels, Specials) create their own group objects, and Messages in turn creates Questions,
 * Errors, Informations, Warnings and Hints, so the whole tree exists before any lookup. The public
 * GetValueByString takes a key such as "Messages.Errors.T_LoadContainer" and hands it to the
 * private recursive overload, which walks one segment per level starting at AllText. A key that
 * does not resolve returns the text "NoKey:" followed by the key instead of null. Handlers share
 * no state; each owns its own tree.
 */
using System;

namespace PritaNex
{
	#region C_AllText
	/// <summary>
	/// Gives access to the text tree through one public lookup. Nothing has to be called before
	/// GetValueByString, because field initialisers build the whole tree while the handler is being
	/// constructed. The two GetValueByString overloads share a name. A call with a single string
	/// reaches the public one, and only code inside this class can call the private one with a
	/// start object.
	/// </summary>
	public class LanguageHandler
	{
		/// <summary>
		/// This is the root that every lookup starts from. It is public and not readonly, so other
		/// code can replace the whole tree or assign single string fields. Each lookup reads
		/// whatever is assigned when the call is made. If AllText were set to null, the next lookup
		/// would throw, because the private overload calls GetType on its start object in both
		/// branches.
		/// </summary>
		public C_AllText AllText = new C_AllText();
		/// <summary>
		/// The body is empty. The AllText initialiser runs before it and has already built every
		/// group and string by the time the constructor returns.
		/// </summary>
		public LanguageHandler() {}	
		#region GetValueByString
		/// <summary>
		/// Resolves the first segment of a dotted path on poObject and recurses on the rest. It
		/// returns null as soon as a segment names no field on the current object. It never
		/// produces the "NoKey:" text itself; that is left to the public overload. Each segment
		/// costs two reflection calls: GetField to test that the field exists, then InvokeMember to
		/// read it. GetField without binding flags matches public fields by exact, case-sensitive
		/// name. A key must therefore use field names such as Messages or ToolTips, not nested
		/// class names such as C_AllMessages.
		/// </summary>
		private object GetValueByString(object poObject, string KeyNameSpace)
		{
			// Stays null unless the last segment is found. The public overload treats that null as
			// a miss.
			object loReturn=null;
		    // Trimming repeats on every recursion level, so spaces around the whole key or around
		    // a segment next to a dot are ignored. A null key throws here, because Trim is called
		    // on it. An empty key trims to "", matches no field and ends as a miss.
		    string lsNS = KeyNameSpace.Trim();	//jede führende und nachfolgende Leerstelle abschneiden
		    // A dot means more segments follow. For "Labels.T_OK" the dot is at index 6. For
		    // "T_OK" IndexOf returns -1 and the else branch handles the last segment.
		    if (lsNS.IndexOf(".") > -1)
		    {
		        // Keeps only the first segment. For "Messages.Errors.T1_FileNotFound" this leaves
		        // "Messages".
		        lsNS = lsNS.Substring(0, lsNS.IndexOf("."));
		        // If the first segment names no field, the whole path fails here and null is
		        // returned without looking at the later segments.
		        if (poObject.GetType().GetField(lsNS) != null)
		        {
		            // Reads the field's current value. For an inner segment this is a group
		            // object, for example the C_AllMessages instance held in the Messages field.
		            object loObject = poObject.GetType().InvokeMember(lsNS, System.Reflection.BindingFlags.GetField, null, poObject, null);
		            // Recurses with everything after the first dot of the untrimmed key.
		            // "Messages.Errors.T1_FileNotFound" continues as "Errors.T1_FileNotFound" on
		            // the Messages object, then as "T1_FileNotFound" on the Errors object. A key
		            // ending in a dot, such as "Labels.", recurses with an empty name, finds no
		            // field and returns null. A segment that exists but holds null would reach
		            // GetType on null one level down and throw.
		            loReturn = GetValueByString(loObject, KeyNameSpace.Substring(KeyNameSpace.IndexOf(".") + 1));
		        }
		    }
		    else
		    {
		        // Last segment. The field value is returned as stored. For a path that stops at a
		        // group, such as "Messages.Errors", that value is the group object itself, not a
		        // string.
		        if (poObject.GetType().GetField(lsNS) != null)
		            loReturn = poObject.GetType().InvokeMember(lsNS, System.Reflection.BindingFlags.GetField, null, poObject, null);
		    }

		    // A null from any depth passes unchanged up through every recursion level to the
		    // public overload.
		    return loReturn;
		}
		public object GetValueByString(string KeyNameSpace)
		{
			// Starts the walk at the root, so the first segment must be ToolTips, Properties,
			// Messages, Labels or Specials. Any other first segment is a miss.
			object loReturn = GetValueByString(AllText, KeyNameSpace);
		    // A null means some segment was not found, or a field held null. Either way the result
		    // becomes a marker that carries the key exactly as passed, including any surrounding
		    // spaces. A missing key therefore shows up in the returned text instead of as a null
		    // the caller would have to check.
		    if (loReturn == null)
		        loReturn = "NoKey:" + KeyNameSpace;
	        return loReturn;
		}
		#endregion GetValueByString
		#region T_AllText
		/// <summary>
		/// Root of the text tree. The nested classes are declarations only. The group fields at the
		/// end of this class create the instances, and only those fields can be reached by
		/// GetValueByString.
		/// </summary>
		public class C_AllText
		{
			#region T_Specials
			/// <summary>
			/// Miscellaneous single values, reached under the prefix "Specials.". They are plain
			/// strings like every other entry. The lookup gives them no special treatment.
			/// </summary>
			public class C_Specials
			{
				/// <summary>
				/// After the leading @, this value is made of .NET custom date and time specifiers:
				/// dd day, MM month, yyyy four-digit year, HH hours on the 24-hour clock, mm
				/// minutes, ss seconds, with dots, a space and colons as literal separators. The @
				/// is not a format specifier, so formatting a date with the value exactly as
				/// returned would copy the @ into the output.
				/// </summary>
				public string T_TimeStampFormat="@dd.MM.yyyy HH:mm:ss";
				/// <summary>
				/// Holds a short language code after the @. The lookup returns it unchanged, @
				/// included.
				/// </summary>
				public string T_TemplateLanguage="@DE";
				/// <summary>
				/// The New...DefaultName entries each hold the German text for a new item of one
				/// kind, for example "Neue Prüfung" after the @. Their keys have the form
				/// "Specials.T_New&lt;Kind&gt;DefaultName".
				/// </summary>
				public string T_NewAssessmentDefaultName="@Neue Prüfung";
				public string T_NewSubjectDefaultName="@Neuer Gegenstand";
				public string T_NewGroupDefaultName="@Neue Gruppe";
				public string T_NewUserDefaultName="@Neuer Benutzer";
				public string T_NewUsergroupDefaultName="@Neue Benutzergruppe";
				public string T_NewDatasetDefaultName="@Neues Datenset";
				/// <summary>
				/// This is a complete descriptive phrase, unlike the three NamedLock entries below.
				/// </summary>
				public string T_IgnoreInvertValueFlag="@Vorzeichenbehandlung in der Quelle ignorieren";
				/// <summary>
				/// Each of the three NamedLock entries ends after a subject and "wird" or "werden",
				/// with no verb and no full stop. The rest of any sentence built from them is not
				/// part of these values.
				/// </summary>
				public string T_NamedLockRessourceplanning="@Die Ressourcenplanung wird";
				public string T_NamedLockAppointmentLabelEditing="@Die Terminbezeichnungen werden";
				public string T_NamedLockOfficeTemplatesEditing="@Die Office-Vorlagen werden";
			}
			#endregion T_Specials

			#region T_AllMessages
			/// <summary>
			/// Groups all message texts into five subgroups. Paths take the form
			/// "Messages.&lt;group&gt;.&lt;field&gt;", where the group segment is the field name
			/// Questions, Errors, Informations, Warnings or Hints, not the C_ class name.
			/// </summary>
			public class C_AllMessages
			{
				/// <summary>
				/// Each subgroup is created once per C_AllMessages instance and therefore once per
				/// LanguageHandler. Assigning another object to one of these fields changes only
				/// this handler's tree.
				/// </summary>
				public C_Questions Questions=new C_Questions();
				public C_Errors Errors=new C_Errors();
				public C_Informations Informations=new C_Informations();
				public C_Warnings Warnings=new C_Warnings();
				public C_Hints Hints=new C_Hints();
				#region T_Questions
				/// <summary>
				/// Question texts under "Messages.Questions.". Across the tree, in most entries a
				/// digit after the T counts the distinct numbered placeholders. T1_ holds {0}, T2_
				/// holds {0} and {1}, T3_ up to {2}, T5_ {0} to {4}. Entries without a digit here
				/// have none. Most names in this group end in YN.
				/// </summary>
				public class C_Questions
				{
					/// <summary>
					/// The plain T_ entries in this group contain no braces, so they can be shown
					/// without formatting.
					/// </summary>
					public string T_DeleteAptSeries="@Möchten Sie diesen Termin oder die Terminserie löschen?";
					public string T_EditAptSeries="@Möchten Sie diesen Termin oder die Terminserie bearbeiten?";
					/// <summary>
					/// Placeholders use .NET composite format syntax. Filling this value with
					/// String.Format needs at least one argument. An index beyond the argument list
					/// makes String.Format throw a FormatException, and with no formatting at all
					/// the braces remain in the text.
					/// </summary>
					public string T1_AppointmentSeriesChange="@Geänderte Termine der Serie werden verworfen.{0}Möchten Sie fortfahren?";
					public string T1_OverwriteRessourceYN="@Beim Einfügen des kopierten Bereichs werden Zellen überschrieben.{0}Möchten Sie fortfahren?"; 
					/// <summary>
					/// Worked example for two placeholders: String.Format with arguments a and b
					/// puts a where {0} stands and b where {1} stands. Passing only a throws,
					/// because {1} has no argument.
					/// </summary>
					public string T2_ReplaceTemplateYN="@Sie haben eine Vorlage mit einem anderen Rechtsstand ausgewählt.{0}Dies kann zum Verlust von Erfassungswerten führen.{1}Wollen Sie den Vorlagenwechsel wirklich durchführen?";

					/// <summary>
					/// The singular and plural archive questions differ only in wording. They take
					/// the same single placeholder in the same position, between their two
					/// sentences.
					/// </summary>
					public string T1_ArchiveAssessmentYN="@Möchten Sie die ausgewählte Prüfung wirklich archivieren?{0}Dadurch wird die Prüfung aus dem Kalender und dem Bericht für Ihren Gegenstand entfernt.";
					public string T1_ArchiveAssessmentsYN="@Möchten Sie die ausgewählten Prüfungen wirklich archivieren?{0}Dadurch werden die Prüfungen aus dem Kalender und dem Bericht für Ihren Gegenstand entfernt.";
					/// <summary>
					/// {0} is quoted inside the sentence, while {1} stands between the two
					/// sentences. The two slots take arguments in that order.
					/// </summary>
					public string T2_LockAssessmentYN="@Möchten Sie die Prüfung '{0}' wirklich abschließen?{1}Damit ist KEINE Bearbeitung der Prüfug mehr möglich!";
					public string T1_UpdateNotifierProxyLogin="@Der Proxyserver verlangt eine Anmeldung{0}Möchten Sie nun die Zugangsdaten eingeben?";
					public string T1_DeleteSelectedAssessmentsYN="@Alle erfassten Daten gehen damit verloren.{0}Möchten Sie die ausgewählten Prüfungen wirklich löschen?";
					public string T1_DeleteSelectedAssessmentYN="@Alle erfassten Daten gehen damit verloren.{0}Möchten Sie die ausgewählte Prüfung wirklich löschen?";
					public string T_DeleteSelectedAppointmentYN="@Möchten Sie den ausgewählten Termin wirklich löschen?";
					public string T_DeleteSelectedUsersYN="@Möchten Sie die inaktiven ausgewählten Benutzer wirklich löschen?";
					public string T_DeleteSelectedUsergroupsYN="@Möchten Sie die ausgewählten Benutzergruppen wirklich löschen?";
					public string T_DeleteSelectedUsergroupYN="@Möchten Sie die Benutzergruppe trotzdem löschen?";
					public string T_DeleteSelectedSubjectsYN="@Möchten Sie die ausgewählten Gegenstände/Gruppen wirklich löschen?";
					public string T_DeleteSelectedInactiveUsersYN="@Möchten Sie die ausgewählten inaktiven Benutzer wirklich löschen?";
					public string T_DeleteSelectedTemplatesYN="@Möchten Sie die ausgewählten Vorlagen wirklich löschen?";
					public string T_DeleteSelectedOfficeTemplatesYN="@Möchten Sie die ausgewählten Office-Benutzervorlagen wirklich löschen?";
					public string T_DeleteSelectedDatasetsYN="@Möchten Sie die ausgewählten Datensets/Gruppen wirklich löschen?";
					public string T_DeleteSelectedTimeEntriesYN="@Möchten Sie die ausgewählten Ist-Zeiten wirklich löschen?";
					public string T_DeleteSelectedAbsenceReasonsYN="@Möchten Sie die ausgewählten Abwesenheitsgründe wirklich löschen?";
					public string T1_DeleteSelectedGroupYN="@Möchten Sie die Gruppe '{0}' wirklich löschen?";
					public string T_CancelEditYN="@Änderungen verwerfen?";			
					public string T_ReplaceTemplateYN="@Die Prüfungsvorlage ersetzen?";
					/// <summary>
					/// Five placeholders. {0} and {1} sit inside the quoted template name, {2} is a
					/// quoted version, {3} stands before a count word inside the sentence, and {4}
					/// lies between the two sentences.
					/// </summary>
					public string T5_DeleteTemplateInUse="@Die Prüfungsvorlage '{0} / {1}' in der Version '{2}' wird in {3} noch nicht abgeschlossenen Prüfung(en) verwendet und kann daher nicht gelöscht werden.{4}Nachdem Sie die Prüfung(en) abgeschlossen haben, können Sie die Vorlage löschen.";			
					public string T_ReplaceDatasetYN="@Möchten Sie das Datenset ersetzen?";
					public string T_InstallEmptyDatasetYN="@Möchten Sie das Datenset trotzdem installieren?";
					/// <summary>
					/// {0} appears twice and {1} five times. Composite formatting replaces every
					/// occurrence of an index, so two arguments fill all seven slots. Worked
					/// example: with x and y, both {0} slots become x and all five {1} slots become
					/// y.
					/// </summary>
					public string T2_ClearAssessmentYN="@Möchten Sie wirklich alle {0} zurücksetzen?{1}{1}Bitte beachten Sie,{1}{1}- dass für den Neustart einer Prüfung der Prüfcontainer neu heruntergeladen werden muss{1}- dass bei einer laufenden Prüfung bei der nächsten Synchronisation alle {0} des auditEditors erneut eingespielt werden";
					public string T_ClearAssessmentPermissionsYN="@Möchten Sie wirklich alle Benutzerzuordnungen initialisieren?";
					public string T_RemoveAssessmentPermissionsYN="@Möchten Sie wirklich alle Benutzerzuordnungen der ausgewählten Elemente entfernen?";
					public string T_OpenReportYN="@Möchten Sie den Bericht jetzt öffnen?";
					public string T2_ReplaceFile="@Die Datei '{0}' existiert bereits.{1}Möchten Sie die Datei ersetzen?";
					public string T1_DeleteFile="@Möchten Sie die Datei '{0}' wirklich löschen?";
					/// <summary>
					/// The three placeholders each stand at a sentence break. No slot takes an item
					/// name.
					/// </summary>
					public string T3_ReplaceAssessmentContainer="@ACHTUNG:{0}Wenn Sie fortfahren, wird der markierte Prüfcontainer und damit auch ALLE DARIN ENTHALTENEN DATEN gelöscht und{1}die Benutzer müssen danach erneut zugeordnet werden!{2}Den markierten Prüfcontainer jetzt durch den ausgewählten ersetzen?";
					public string T_DeleteLogFilesYN="@Möchten Sie die Logdaterien wirklich löschen?";
					public string T_ServiceRestartYN="@Möchten Sie den dorvitec auditService wirklich neu starten?";			
					public string T_InstallTemplatesYN="@Möchten Sie die heruntergeladenen Prüfungsvorlagen jetzt installieren?";
				}
				#endregion T_Questions

				#region T_Informations
				/// <summary>
				/// Informational texts under "Messages.Informations.", the largest group. Some
				/// wording is repeated in other groups, for example T_Unavailable here and in
				/// Labels. The path alone decides which field is read, so the two can hold
				/// different texts without affecting each other.
				/// </summary>
				public class C_Informations
				{
					/// <summary>
					/// A typical T1_ entry: the single argument is quoted inside the sentence.
					/// </summary>
					public string T1_UsernameAlreadyTaken="@Der Benutzername '{0}' ist bereits vergeben.";
					public string T_NoHolidaysAvailable="@Feiertage werden daher nicht angezeigt.";
					/// <summary>
					/// Both reminder texts take three arguments in the order {0}, {1}, {2}. The
					/// Past and Future variants differ only in their first word.
					/// </summary>
					public string T3_Reminder_BeginPast="@Begann am {0}, den {1} um {2}";				
					public string T3_Reminder_BeginFuture="@Beginnt am {0}, den {1} um {2}";
					/// <summary>
					/// Both duration texts take two numbers in order. The units are written with
					/// (en) and (n) plural markers, so one text serves for any count.
					/// </summary>
					public string T2_Reminder_DaysAndHoursUntilApt="@{0} Tag(en) und {1} Stunde(n)";
					public string T2_Reminder_HoursAndMinutesUntilApt="@{0} Stunde(n) und {1} Minute(n)";
					/// <summary>
					/// {0} stands before the German word for working days and takes a count.
					/// </summary>
					public string T1_CapacityChartTitle="@Auslastung der {0} Arbeitstage im Prüfungszeitraum";
					public string T_InactiveOrUnlicensedUserHint="@*Benutzer* sind entweder nicht in der Lizenz enthalten (inaktiv) oder besitzen aktuell keine Lizenz für die Prüfungsvorlage";
					public string T_PredictedEffortHint="@* geschätzter Aufwand in Stunden";
					public string T_NoLicensedUsersFound="@Es wurden keine lizensierten Benutzer gefunden.";
					public string T_AppWillBeClosed="@Das Programm wird nun beendet.";
					public string T_RetrievingDatasetPoints="@Datensetpunkte werden ermittelt";
					public string T_BookingsDatasetEmpty="@Keine Daten vorhanden";
					public string T_PreparingData="@Daten werden bereitgestellt";
					public string T_ConnectingUpdateServer="@Verbindung zum Update-Server wird aufgebaut.";
					public string T_RetrievingVersion="@Versionsinformationen werden ermittelt";
					public string T1_MissingTargetDir="@Das Installationsverzeichnis '{0}' existiert nicht.";
					public string T1_FileExists="@Die Datei '{0}' existiert bereits.";
					public string T_AssessmentWontBeDeleted1="@Sie wird daher nicht gelöscht.";
					public string T_AssessmentWontBeDeleted2="@Sie wird jedoch nicht gelöscht.";
					public string T1_AssessmentUserBlocked="@Die Prüfung '{0}' wurde von einem anderen Benutzer gesperrt.";
					public string T1_AssessmentUserUnblocked="@Die Prüfung '{0}' wurde von einem anderen Benutzer freigegeben.";
					public string T1_AssessmentUserLocked="@Die Prüfung '{0}' wurde von einem anderen Benutzer abgeschlossen.";
					public string T_NotFound="@Nicht gefunden";
					/// <summary>
					/// The two DSMR entries keep four spaces after the @ as part of their value.
					/// GetValueByString trims only the key, never the returned text.
					/// </summary>
					public string T_DSMR_ValuesBypassed="@    - davon übersprungen";
					public string T_DSMR_ValuesRefreshed="@    - davon aktualisiert";
					public string T_DSMR_AvailableInDS="Verfügbar im Datenset";
					public string T_Found="@Gefunden";
					public string T1_ApplyDatasetTo="@auf {0}";
					public string T1_ApplyDatasetToDataGroup="@auf Datengruppe: {0}";			
					public string T1_TrainingParticipant="@Sie arbeiten als Benutzer '{0}'!";
					public string T1_NoLicensedUser4VendorTemplate="@Es wurden keine lizensierten Benutzer für die Vorlage der gewählten Prüfung gefunden.{0}Bitte kontaktieren Sie dorvitec.";
					public string T_EmptyUserGroup="@keine Benutzer in der Gruppe";
					public string T_ErrGetPermissionSet="@Das Rechte-Datenset konnte nicht vom Server geladen werden.";
					public string T_NoActiveUsers="@Es sind keine aktiven Benutzer vorhanden.";
					public string T_AssessmentWasDeleted="@Die Prüfung wurde bereits gelöscht.";
					/// <summary>
					/// The square brackets around {0} and {1} are literal characters. Only curly
					/// braces mark placeholders.
					/// </summary>
					public string T2_IncompatibleInterchanger="@inkompatible Interchanger-Versionen: Client [{0}] - Server [{1}]";
					/// <summary>
					/// {2} lies inside the sentence, between the count clause and the closing
					/// clause, while {0} and {1} take the quoted name and the count.
					/// </summary>
					public string T3_DeleteSubjectInUse="@Der Prüfungsgegenstand '{0}' wird in {1} Prüfung(en) verwendet{2}und kann daher nicht gelöscht werden.";
					public string T1_DragDropTargetElementIsDeleted="@Das Zielelement wurde gelöscht.{0}Bitte aktualisieren Sie die Bereichsansicht.";
					public string T1_TargetElementIsDeleted="@Das Zielelement wurde gelöscht.{0}Die Bereichsansicht wird aktualisiert.";
					/// <summary>
					/// {1} stands before the word for permissions, splitting one sentence into two
					/// parts.
					/// </summary>
					public string T2_UserGroupAssigned="@Der Benutzergruppe '{0}' sind in folgenden Prüfung(en):{1}Berechtigungen zugewiesen.";
					public string T1_UsersShouldSendData="@Die Benutzer in dieser Gruppe sollten{0}vor dem Löschen Ihre Erfassungen im dorvitec auditEditor senden.";
					public string T1_WordTemplateInUse="@Die Wordvorlage '{0}' ist bereits geöffnet.";			
					public string T_RetryLater="@Bitte wiederholen Sie den Vorgang zu einem späteren Zeitpunkt.";
					public string T_ChooseState="@Bitte wählen Sie zunächst Ihr Bundesland";
					public string T_UserGroupDelete="@Mindestes eine von der Löschung betroffene Prüfung ist in Bearbeitung.";
					public string T_UserGroupEdit="@Mindestes eine von den Änderungen betroffene Prüfung ist in Bearbeitung.";
					public string T1_FileNotFoundOnServer="@Die Datei '{0}' wurde auf dem Server nicht gefunden.";
					public string T3_DownloadProgress="@{0} [{1} von {2} Kilobytes]";
					public string T1_InstallDirIsMissing="@Das Installationsverzeichnis {0} existiert nicht.";
					/// <summary>
					/// Three quoted or named values in order: a kind of file, a name, a directory.
					/// </summary>
					public string T3_WordTemplateInstalled="@Die {0} '{1}' wurde in das Verzeichnis '{2}' installiert.";
					public string T1_OfficeTemplateInstalled="@Die Vorlage '{0}' wurde installiert.";
					/// <summary>
					/// Two counts in order: the current booking number and the total.
					/// </summary>
					public string T2_BookingCounter="@Konten bebuchen (Buchung {0} von {1})";
					public string T_ProvideAccountingChart="@Kontenplan bereitstellen";
					public string T_GetAccountingChart="@Kontenplan einlesen";
					public string T_ReadCalculation="@Positionskalkulation einlesen";
					public string T_ProvideCalculation="@Positionskalkulation bereitstellen";			
					public string T_NameMustBeEntered="@Ein Name muss eingegeben werden.";
					public string T1_NameExistsInGroup="@Der Name '{0}' ist in dieser Gruppe bereits vergeben.";
					public string T_SubjectMustBeSelected="@Ein Gegenstand muss ausgewählt werden.";
					public string T_TemplateMustBeSelected="@Eine Vorlage muss ausgewählt werden.";
					public string T_UserGroupNameExists="@Benutzergruppenname schon vergeben.";
					public string T_UsernameExists="@Benutzername schon vergeben.";
					public string T1_WinLoginExistsForUser="@Für den Benutzer '{0}' existiert bereits ein Windows-Login mit diesem Name.";
					public string T_AssessmentNameExists="@Prüfungsname schon vergeben.";
					public string T_DatasetNameExists="@Datensetname schon vergeben.";
					public string T_SubjectNameExists="@GegenstandsName schon vergeben.";
					public string T_GroupNameExists="@Gruppenname schon vergeben.";			
					public string T_Deleted="@gelöscht";
					public string T_Unknown="@unbekannt";
					public string T_Unavailable="@nicht verfügbar";
					public string T_DBUnavailable="@auditDB nicht verfügbar!";
					/// <summary>
					/// Each of the three placeholders stands at a sentence break. The file names,
					/// the folder setting name and the configuration file name in the text are
					/// literal wording, not slots.
					/// </summary>
					public string T3_ServerUnavailable="@auditServer nicht verfügbar!{0}Verifizieren Sie bitte zunächst die auditDB- und auditService-Versionen:{1}Öffnen Sie dazu die Datei 'DBVERSION.TXT' in dem in der dorvitec auditService-Konfiguration angegebenen 'Dateiablage-Basisverzeichnis';{2}dieses können Sie dem Eintrag 'DataFolder' in der Datei SystemConfig.xml im dorvitec auditService-Programmverzeichnis entnehmen.";
					public string T_ExcelIsNotInstalled="@Excel ist nicht installiert.";
					public string T_DotxIsMissing="@keine Word-Vorlage vorhanden.";
					public string T_WordIsNotInstalled="@Word ist nicht installiert.";
					public string T_ReportBuildFailure="@Der Bericht kann daher nicht erstellt werden.";
					public string T_OpenWithExcelFailure="@Die Datei kann daher nicht mit Excel geöffnet werden.";
					public string T1_ReportOpenFailure="@Der Bericht '{0}' kann daher nicht geöffnet werden.";
					public string T1_DatasetInstalled="@Das Datenset '{0}' wurde installiert!";
					public string T1_DatasetReplaced="@Das Datenset '{0}' wurde ersetzt!";
					public string T1_TemplateInstalled="@Die Prüfungsvorlage '{0}' wurde installiert!";
					public string T1_TemplateReplaced="@Die Prüfungsvorlage '{0}' wurde ersetzt!";
					/// <summary>
					/// T4_TemplateExists and T5_TemplateExistsNotInstalled use the first four
					/// placeholders in the same order: template, vendor, identity, version. The T5
					/// text adds a usage count as {4}.
					/// </summary>
					public string T4_TemplateExists="@Eine Prüfungsvorlage mit den Bindungen Vorlage '{0}', Hersteller '{1}' und Identität '{2}' in der Version '{3}' ist bereits installiert";
					public string T5_TemplateExistsNotInstalled="@Eine Prüfungsvorlage mit den Bindungen Vorlage '{0}', Hersteller '{1}' und Identität '{2}' in der Version '{3}' ist bereits installiert und wird in {4} Prüfung(en) verwendet. Diese Prüfungsvorlage kann nicht mit der gleichen Version ersetzt werden";
					public string T1_TemplateUsage="@und wurde für {0} Prüfung(en) verwendet (diese Zuordnung(en) werden entfernt)";
					public string T2_NoVendorTemplateLicense="@KKeine Lizenz für die Prüfungsvorlage '{0}' des Herstellers '{1}' gefunden.";
					public string T1_NoVendorTemplateLicenses="@Keine lizensierten Vorlagen des Herstellers '{0}' gefunden.";
					/// <summary>
					/// Placeholder order does not follow the order of meaning. {0} is the customer,
					/// {2} the template and {4} the vendor, while {1} and {3} sit between them, {3}
					/// right after the quoted template.
					/// </summary>
					public string T5_NoVendorCustomerTemplateLicense="@Keine Lizenz des Kunden '{0}' für die{1}Prüfungsvorlage '{2}'{3} des Herstellers '{4}' gefunden.";
					public string T1_NoTemplateVersion="@Die Prüfungsvorlage '{0}' enthält keine Versionsinformation.";
					public string T1_NoTemplateBinding="@Die Prüfungsvorlage '{0}' enthält keine Bindungsinformation.";
					public string T1_NoIdentity="@Die Prüfungsvorlage '{0}' enthält keine Identitätsinformation.";
					public string T_NoTemplateName="@Die Prüfungsvorlage enthält keine Namensinformation.";			
					public string T_NoTemplateInformations="@Die Informationen zu der Prüfungsvorlage können nicht ermittelt werden.";
					public string T_NoTemplateRecord="@Die Datei enthält keine Informationen zu der Prüfungsvorlage.";
					public string T_NoValidValuesDatasetFile="@Keine gültige Datenset-Datei mit Werten ausgewählt.";
					public string T_NoValidNotesDatasetFile="@Keine gültige Datenset-Datei mit Notizen ausgewählt.";
					public string T_NoValidAdaptionNodeDatasetFile="@Keine gültige Datenset-Datei mit Abschnitten ausgewählt.";
					public string T_NoValidExternalReferencesDatasetFile="@Keine gültige Datenset-Datei mit externen Referenzen ausgewählt.";
					public string T_NoValidPermissionsDatasetFile="@Keine gültige Datenset-Datei mit Berechtigungen ausgewählt.";
					public string T_NoValidPredictedEffortsDatasetFile="@Keine gültige Datenset-Datei mit Aufwänden ausgewählt.";
					public string T_DatasetContainsNoData="@Die Datei enthält keine Daten.";
					public string T_NoDatasetName="@Das Datenset hat keinen Namen.";
					/// <summary>
					/// The three quoted slots take, in order, a data set type, a name and a group.
					/// </summary>
					public string T3_DatasetExists="@Es ist bereits ein Datenset des Typs '{0}' mit dem Namen '{1}' ist in der Gruppe '{2}' vorhanden.";
					public string T_EmptyDataset="@Das zu installierende Datenset des Datensetpunkts '{0}' wird keine Werte enthalten.";
					public string T_NoPositions="@Keine Buchungspositionen gefunden.";
					public string T_YearsCount="@Die Buchungsdatei darf nur Buchungen eines Jahres enthalten.";
					public string T_NoAssessmentSelected="Kein Prüfcontainer ausgewählt.";			
					public string T1_FileIsDownloading="@Lädt '{0}'  herunter";
					public string T_PrepareLC="@vorbereiten";
					public string T_PrepareUC="@Vorbereiten";
					public string T_DownloadingFile="@Datei wird heruntergeladen";
					public string T_LoadingData="@Daten werden geladen";
					public string T_RecalcNewLicense="@Eine neue Lizenz wurde eingespielt";
					public string T_RecalcUpdateFromV110="@Update von Version 1.9 oder früher.";
					public string T_RecalcAssessment="@Neuberechnung und Aktualisierung der Prüfungsstatistiken";
					/// <summary>
					/// This value is only "{0}", with no @. Formatted, it yields exactly the text
					/// of its first argument.
					/// </summary>
					public string T1_RecalcAssessment="{0}";
					/// <summary>
					/// Two counts in order for a progress text: current and total.
					/// </summary>
					public string T2_RecalcStatistics="@Die Prüfungsstatistiken werden berechnet: {0} von {1}";
					public string T_ReceivingTemplate="@Der Vorlagencontainer wird empfangen";
					public string T_OpeningTemplate="@Der Vorlagencontainer wird geöffnet";
					public string T_GetDatasetPoints="@Zusammenführungspunkte werden ermittelt";
					public string T_GetDatasets="@Datensets werden ermittelt";
					public string T_UpdateAssessment="@Der Prüfcontainer wird aktualisiert";
					public string T_ReceivingAssessment="@Der Prüfcontainer wird empfangen";
					public string T_SendingUpdatedAssessment="@Der aktualisierte Prüfcontainer wird gesendet";
					public string T_CopyingAssessment="@Der Prüfcontainer wird kopiert";
					public string T_OpeningAssessment="@Der Prüfcontainer wird geöffnet";
					public string T_SavingAssessment="@Der Prüfcontainer wird gespeichert";			
					public string T_NoExistingSubject="@Es kann keine Prüfung erstellt werden solange noch kein Prüfgegenstand angelegt wurde.";
					public string T_NoExistingDataset="@Diese Funktion ist nicht verfügbar solange noch kein Datenset installiert wurde.";
					public string T_NoExistingTemplate="@Es kann keine Prüfung erstellt werden solange noch keine Prüfungsvorlage installiert wurde.";
					public string T_DownloadingAssessmentContainer="@Prüfcontainer herunterladen";
					public string T_DownloadingAssessmentHistory="@Prüfungshistorie herunterladen";
					public string T_DownloadingLogfiles="@Logdateien herunterladen";
					public string T_DeleteFileFromArchive="@Datei aus dem Archiv löschen";
					/// <summary>
					/// Both replacement-success texts use {0} only between their two sentences.
					/// </summary>
					public string T1_TemplateReplacementSuccess="@Die Vorlage der Prüfung wurde erfolgreich ersetzt!{0}Bitte überprüfen Sie die Berechtigungen.";
					public string T1_AssessmentReplacementSuccess="@Der Prüfcontainer wurde erfolgreich ersetzt!{0}Bitte überprüfen Sie die Berechtigungen.";
					public string T1_NoCompatibleTemplateFound="@Keine zur gewählten Prüfung '{0}' passende Vorlage gefunden.";
					public string T_ReplaceUsedAssessmentTemplate="@Die Vorlage der Prüfung ersetzen";
					public string T_CollectingInformations="@Informationen werden gesammelt";
					public string T1_AssessmentCreated="@Die Prüfung '{0}' wurde erstellt.";
					public string T1_AssessmentIsArchivedOrDeleted="@Die Prüfung '{0}' wurde von einem anderen Benutzer archiviert oder gelöscht.";
					public string T1_SubjectIsDeleted="@Der Gegenstand '{0}' wurde von einem anderen Benutzer gelöscht.";
					public string T1_GroupIsDeleted="@Die Gruppe '{0}' wurde von einem anderen Benutzer gelöscht.";
					public string T1_UsergroupIsDeleted="@Die Benutzergruppe '{0}' wurde von einem anderen Benutzer gelöscht.";
					public string T1_DatasetIsDeleted="@Das Datenset '{0}' wurde von einem anderen Benutzer gelöscht.";
					public string T1_AppointmentIsDeleted="@Der Termin '{0}' wurde von einem anderen Benutzer gelöscht.";
					public string T1_AppointmentSeriesIsDeleted="@Die Terminserie '{0}' wurde von einem anderen Benutzer gelöscht.";
					/// <summary>
					/// {0} separates the success sentence from the request to repeat the last
					/// action.
					/// </summary>
					public string T1_ProxyReconnected="@Die Verbindung zum Proxy-Server wurde erfolgreich wiederhergestellt{0}Bitte wiederholen Sie Ihre letzte Aktion.";
					public string T1_ServiceProxyLoginInfo="@Der Proxyserver verlangt für die Verbindung zum dorvitec auditService eine Anmeldung{0}Ohne diese kann der dorvitec auditManager nicht ausgeführt werden.";
					/// <summary>
					/// Three placeholders, each at a break between the four sentences.
					/// </summary>
					public string T3_ServiceProxyLoginFailed="@Da keine Proxy-Anmeldung erfolgte, kann keine{0}Verbindung zum dorvitec auditService aufgebaut werden{1}Bitte kontaktieren Sie Ihren Systemadministrator für die Proxy-Zugangsdaten{2}Der dorvitec AuditManager wird nun beendet.";
					/// <summary>
					/// In the T4 and T5 proxy error texts, '{1}' is the only quoted slot and takes
					/// a message. {0}, {2}, {3} and where present {4} stand at sentence breaks, so
					/// the argument list must keep that order.
					/// </summary>
					public string T4_ServiceSystemProxyError="@Aufgrund eines System-Proxy-Fehlers kann keine Verbindung zum dorvitec auditService aufgebaut werden:{0}Meldung '{1}'{2}Bitte kontaktieren Sie Ihren Systemadministrator{3}Der dorvitec AuditManager wird nun beendet.";
					public string T5_ServiceManualProxyError="@Es kann keine Verbindung zum dorvitec auditService aufgebaut werden:{0}Meldung '{1}'{2}Überprüfen Sie bitte die Proxy-Einstellungen [Menü Datei-Einstellungen-Benutzer] und{3}wiederholen Sie den Verbindungsversuch [Menü Datei-Neu verbinden] oder{4}kontaktieren Sie Ihren Systemadministrator.";
					public string T2_UpdateNotifierProxyLoginFailed="@Da keine Proxy-Anmeldung erfolgte, werden Sie nicht{0}automatisch über verfügbare Updates informiert{1}Bitte kontaktieren Sie Ihren Systemadministrator für die Proxy-Zugangsdaten.";
					public string T1_UpdateNotifierProxyTLoginRejected="@Da keine Proxy-Anmeldung erfolgte, werden Sie nicht{0}automatisch über verfügbare Updates informiert.";
					/// <summary>
					/// Same layout on a smaller scale: message in '{1}', breaks at {0} and {2}.
					/// </summary>
					public string T3_UpdateNotifierSystemProxyError="@Aufgrund eines System-Proxy-Fehlers werden Sie nicht automatisch über verfügbare Updates informiert:{0}Meldung '{1}'{2}Bitte kontaktieren Sie Ihren Systemadministrator.";
					public string T5_UpdateNotifierManualProxyError="@Aufgrund eines Fehlers werden Sie nicht automatisch über verfügbare Updates informiert:{0}Meldung '{1}'{2}Überprüfen Sie bitte die Proxy-Einstellungen [Menü Datei-Einstellungen-Benutzer] oder{3}kontaktieren Sie Ihren Systemadministrator{4}Geänderte Einstellungen werden beim nächsten Programmstart wirksam.";
					/// <summary>
					/// Two quoted values in order: an address as {0}, a port as {1}.
					/// </summary>
					public string T2_TimeOutHint_PROXY="@Vermutlich läuft auf der angegebenen IP-Adresse '{0}' kein Proxy oder der Proxy-Port '{1}' ist falsch.";
					public string T1_TimeOutHint_SERVICE="@Vermutlich läuft der Service auf '{0}' nicht.";
					public string T1_TimeOutHint_UPDATENOTIFIER="@Vermutlich ist der UpdateNotifier auf '{0}' nicht erreichbar.";			
					public string T1_ProxyHint_403="@Vermutlich ist die URL '{0}' im Proxy gesperrt.";
					public string T1_ProxyHint_404="@Adresse '{0}'";
					public string T_ProxyHint_11001="@Vermutlich ist der Proxy-Server offline oder die eingetragene IP-Adresse ist falsch.";
					public string T1_ProxyHint_4="@Vermutlich ist ist die URL '{0}' ungültig.";
					public string T3_GenerellProxyErrorMsg="@Die Proxy-Anmeldung war erfolgreich, es ist jedoch ein Fehler aufgetreten:{0}Meldung '{1}'{2}Bitte kontaktieren Sie Ihren Systemadministrator.";
					public string T_ProxyLoginSuceeded="@ - Anmeldung erfolgreich.";
					public string T_ProxyLoginFailed="@ - Anmeldung fehlgeschlagen.";
					public string T_NoProxyFound="@Es wurde kein Proxy-Server gefunden.";
					/// <summary>
					/// The value holds the XML entity spellings &amp;lt; and &amp;gt; as literal
					/// characters. Neither the lookup nor composite formatting turns them into
					/// angle brackets. {0} to {4} fill in order, and {3} follows a literal arrow.
					/// </summary>
					public string T5_UpdateServer403="@{0}:{1}{2} -> {3}{4}Bitte überprüfen Sie den Eintrag '&lt;UpdateBaseURL&gt;' in der Datei 'SystemConfig.xml' im Programmverzeichnis.";
					/// <summary>
					/// The same literal entity spellings as in T5_UpdateServer403, with one quoted
					/// address slot and one break.
					/// </summary>
					public string T2_UpdateServer404="@Der dorvitec-UpdateServer konnte nicht unter der Url '{0}' gefunden werden.{1}Bitte korrigieren Sie den Eintrag '&lt;UpdateBaseURL&gt;' in der Datei 'SystemConfig.xml' im Programmverzeichnis.";
					/// <summary>
					/// The three version texts each take one quoted version string as {0}.
					/// </summary>
					public string T1_Uptodate="@Die Version '{0}' ist aktuell";
					public string T1_Updatable="@Update auf die Version '{0}'verfügbar";
					public string T1_UpdateUnknown="@Die Serverversion '{0}' kann neuer sein";
					public string T_Installable="@installierbar";
					/// <summary>
					/// The login refusal texts have no placeholders, except the customer and vendor
					/// mismatch texts, which quote one name each.
					/// </summary>
					public string T_UserInactive="@Der Benutzer ist inaktiv - Anmeldung nicht möglich";
					public string T_UserNotFound="@Der Benutzer wurde nicht in der Lizenz gefunden; Anmeldung nicht möglich.";
					public string T_UnlicensedApplicationUser="@Der Benutzer besitzt keine auditManager-Lizenz; Anmeldung nicht möglich.";
					public string T1_CustomerMatchFail="@Falscher Kunde '{0}' in der auditManager-Lizenz; Anmeldung nicht möglich.";
					public string T1_VendorMatchFail="@Falscher Hersteller '{0}' in der auditManager-Lizenz; Anmeldung nicht möglich.";
				}
				#endregion T_Informations

				#region T_Errors
				/// <summary>
				/// Error texts under "Messages.Errors.". Most carry no placeholders, and those that
				/// do follow the digit-prefix rule.
				/// </summary>
				public class C_Errors
				{
					/// <summary>
					/// The 'HH:mm' in both validation texts is wording in single quotes, not a
					/// placeholder and not applied as a format here.
					/// </summary>
					public string T_AptStartTimeValidationError="@Bitte geben Sie die Startzeit im Format 'HH:mm' an";
					public string T_AptEndTimeValidationError="@Bitte geben Sie die Endzeit im Format 'HH:mm' an";
					public string T_ReplacingTemplate="@Fehler beim Ersetzen der Vorlage";
					public string T_BookingsContainDataOverOneYear="@Die Buchungsdatei darf nur Buchungen eines Jahres enthalten";
					public string T_BookingsRetrieveBookingYearError="@Das Buchungsjahr wurde nicht am Anfang einer der ersten 6 Zeilen der Buchungsdatei gefunden";
					public string T_DotxNotFound="@Es wurde keine Wordvorlage gefunden.";
					public string T_OfficeTemplateNotFound="@Es wurde keine Office-Vorlage gefunden.";
					public string T_WordTemplateNotFound="@Es wurde keine Word-Vorlage gefunden.";
					/// <summary>
					/// The sample address in the text is part of the message. Nothing in this code
					/// parses it.
					/// </summary>
					public string T2_ProxyStringFormat="Der Eintrag '{0}' für den manuellen Proxy hat ein falsches Format:{1}Beispiel: 'http[s]://192.168.72.0:80'";
					public string T1_CreateAssessmentWorkingCpoy="@Es konnte keine Arbeitskopie der Prüfung '{0}' erstellt werden";
					public string T_RegisterFileExtensions="@Die Dateiendungen konnten nicht registriert werden:";
					public string T1_FileNotFound="@Die Datei '{0}' wurde nicht gefunden.";
					public string T_LoadContainer="@Fehler beim laden oder Öffnen des Prüfcontainers.";
					/// <summary>
					/// {0} is the quoted name inside the sentence, and {1} stands at the very end,
					/// after the full stop.
					/// </summary>
					public string T2_LicenseScope="@Die Datei 'SystemConfig.xml' im Programmverzeichnis ist NICHT für den '{0}' geeignet.{1}";
					/// <summary>
					/// Two quoted values in order: the file name, then the line.
					/// </summary>
					public string T2_BookingsFileCorrupt="@Die Buchungsdatendatei '{0}' ist in Zeile '{1}' korrupt!";
					public string T_ReportBuilderContainerError="@Der Bericht kann nicht erzeugt werden, da Fehler im Prüfcontainer gefunden wurden.";
				}
				#endregion C_Errors

				#region C_Warnings
				/// <summary>
				/// Holds only T_Dummy. "Messages.Warnings.T_Dummy" is the one path that resolves in
				/// this group, and any other name below it returns the NoKey text.
				/// </summary>
				public class C_Warnings
				{
					public string T_Dummy="@Dummy";
				}
				#endregion C_Warnings
		
				#region T_Hints
				/// <summary>
				/// Same shape as Warnings: only "Messages.Hints.T_Dummy" resolves.
				/// </summary>
				public class C_Hints
				{
					public string T_Dummy="@Dummy";
				}
				#endregion T_Hints
			}			
			#endregion T_AllMessages

			#region T_Tooltips
			/// <summary>
			/// Tooltip texts. The path prefix is "ToolTips." with a capital second T, as the root
			/// field is spelled, because lookup matches field names case-sensitively and ignores
			/// the class name C_Tooltips.
			/// </summary>
			public class C_Tooltips
			{
				public string T_ClassTreeFilterMode="@Filtermodus auswählen";
				public string T_ClassTreeFilterClear="@Filter entfernen";
				public string T_EditAppointmentLabels="@Terminbezeichnungen bearbeiten";
				public string T_EditAbsenceReasons="@Abwesenheitsgründe bearbeiten";
				public string T_SetAbsence="@Abwesenheitszeiten setzen";
				public string T_DeleteAbsence="@Abwesenheitszeiten löschen";
				/// <summary>
				/// The T1_ tooltips use {0} either for a quoted value, as here and in T1_NLogLevel,
				/// or at a break inside the text, as in T1_AssessmentCopy. T2_AssessmentDeactivate
				/// has two such breaks.
				/// </summary>
				public string T1_NoTimeEntryLicense="@Keine Istzeiten-Lizenz für '{0}' gefunden";
				public string T_ReopenAssessment="@Die markierte Prüfung nach Eingabe eines Passworts wieder aufschließen";
				public string T_ServiceRestart="@Den dorvitec auditService neu starten";
				public string T_NewServiceLicense="@Eine neue Lizenz für den dorvitec auditService hochladen";
				public string T_ServiceUpdate="@Den dorvitec auditService auf eine neue Version aktualisieren";
				public string T1_NLogLevel="@Das aktuelle LogLevel ist '{0}'";
				public string T_AddUser2Group="@Die links markierten Benutzer der Gruppe hinzufügen";
				public string T_RemoveUserFromGroup="@Die rechts markierten Buntzer aus der Gruppe entfernen";
				public string T_DLHistory="@Eine Historie der markierten Prüfung herunterladen";
				public string T_LicenseChangeRequest="@Unterstützt Sie bei der Anforderung von Lizenzänderungen";
				public string T_DLAssessmentContainer="@Lädt den Container der markierten Prüfung herunter";
				public string T_ReplaceTemplateContainer="@Ersetzt im zu bearbeitenden Prüfcontainer die Prüfvorlage, beispielsweise nach einer Vorlagenaktualisierung";			
				public string T_ReplaceAssessmentContainer="@Ersetzt den markierten Prüfcontainer";
				public string T_AssessmentNew="@Erstellt eine neue Prüfung";
				public string T_AssessmentEdit="@Ermöglicht das Ändern einer erstellten Prüfung";
				public string T1_AssessmentCopy="@Kopiert Prüfungen und{0}überträgt die ausgewählten Werte";
				public string T1_AssessmentActivate="@Gibt eine erstellte Prüfung{0}für die Bearbeitung durch die Prüfer frei";
				public string T2_AssessmentDeactivate="@Sperrt eine aktivierte Prüfung.{0}Erfasste Werte werden nicht mehr empfangen und{1}Container können nicht mehr heruntergeladen werden";
				public string T_AssessmentLock="@Schützt eine Prüfung vor Veränderungen oder Löschen";
				public string T1_AssessmentDelete="@Löscht eine Prüfung,{0}die nicht abgeschlossen ist";
				public string T1_AssessmentArchive="@Archiviert eine Prüfung und{0}schützt diese vor Veränderungen oder Löschen";
				public string T1_TimeEntriesEdit="@Bearbeitungszeiten einer Prüfung{0}erfassen oder ändern";
				public string T1_BuildFinalReport="@Erzeugt den Bericht{0}auf Basis vorhandener Daten";
				public string T1_ShowMaintanance="@Ermöglicht z.B. den Aufruf des TeamViewers{0}oder das Verwalten der Office-Vorlagen";
				public string T1_UpdatesAvailable="@Es stehen neuere Versionen Ihrer{0}Programmkomponenten zur Verfügung";
				/// <summary>
				/// The literal contains an escaped double quote, so the stored text holds a plain
				/// quote character next to typographic quotes and no backslash.
				/// </summary>
				public string T1_AssessmentViews="@Lässt das Wechseln der Ansicht{0}des Arbeitsbereichs „Prüfungen\"“ zu";
				public string T1_ReloadAllData="@Aktualisiert die Informationen{0}zu allen Prüfungen";
				public string T1_ResetLayout="@Setzt die Arbeitsbereiche auf{0}den Ursprungszustand zurück";
				public string T_FreezeLayout="@Erlaubt das Anordnen der Arbeitsbereiche";
				public string T_Download="@Verfügbare Komponenten herunterladen";
				public string T_ForumLink="@Öffnet das dorvitec Forum im Web";
				public string T_RemoteSupport="@Startet den dorvitec QS-Client für eine Fernwartung";
				public string T_Resourceplanning="@Verfügbarkeit der Ressoucen planen";
			}
			#endregion T_Tooltips
	
			#region T_AllLabels
			/// <summary>
			/// Short label texts under "Labels.". Three entries carry placeholders: T1_File,
			/// T1_LicenseExpireInDays and T1_ReplaceTemplate. All others can be shown unformatted.
			/// </summary>
			public class C_AllLabels
			{
				public string T_Service="@dorvitec auditService";
				public string T_Process="@Verarbeiten";
				public string T_Reset="@Zurücksetzen";
				public string T_Workdays="@Arbeitstage";
				public string T_CalculationPlanRootNodeName="@Konten";
				public string T_CalculationPLanRootItemName="@Positionen";
				public string T_ShowMore="@Mehr anzeigen";
				public string T_ArchivConverted16="@Konvertiert aus Version 1.6";
				public string T_SuiteName="@dorvitec auditSuite";
				public string T_Activationkey="@Aktivierungsschlüssel";
				public string T_OK="@OK";
				/// <summary>
				/// T_Errors and T_Error hold the same text, as do T_User and T_Users. Each key
				/// resolves on its own, and assigning to one leaves the other unchanged.
				/// </summary>
				public string T_Errors="@Fehler";
				public string T_Error="@Fehler";
				public string T_Yes="@Ja";
				public string T_No="@Nein";
				public string T_Help="@Hilfe";
				public string T_Ignore="@Ignorieren";
				public string T_Retry="@Wiederholen";
				public string T_Next="@Weiter";
				public string T_ShowDetails="@Details anzeigen";
				public string T_Show="@Anzeigen";
				public string T_ShowWorkspaces="@Einblenden";
				public string T_Active="@Aktiv";
				public string T_Inactive="@Inaktiv";
				public string T_Installed="@Installiert";
				public string T_Available="@Verfügbar";
				public string T_Unavailable="@nicht verfügbar";
				public string T_NotInstalled="@nicht installiert";
				public string T_AE_Reporter="@Erfasser";
				public string T_AE_Manager="@Manager";
				public string T_AE_Developer="@Entwickler";
				public string T_ArchiveAssessment="@Prüfung archivieren";
				public string T_LockAssessment="@Prüfung abschliessen";
				public string T_ReplaceAssessment="@Prüfcontainer ersetzen";
				public string T_UploadTemplate="@Vorlage hochladen";
				public string T_Ready="@Fertig";				
				public string T_File="@Datei";
				public string T_Files="@Dateien";
				public string T1_File="@Datei: {0}";
				/// <summary>
				/// The ampersand after the @ is part of the stored value and comes back from the
				/// lookup unchanged.
				/// </summary>
				public string TS_File="@&Datei";
				public string T_BookingsDatasetRootPoint="@Buchungspositionen";
				public string T_Application="@Anwendung";
				public string T_Applications="@Anwendungen";
				public string T_DownloadTarget="@Speicherort für herunterzuladenen Datei(en):";
				public string T_Manual="@Handbuch";
				public string T_UpdateManual="@Updateanleitung";
				public string T_RootElement="@Hauptelement";
				public string T_Result="@Ergebnis";
				public string T_Total="@Gesamt";
				public string T_WordFile="@Word-Dokument";
				public string T_WordTemplate="@Word-Vorlage";
				public string T_WordTemplates="@Word-Vorlagen";
				public string T_ExcelTemplates="@Excel-Vorlagen";
				/// <summary>
				/// The UC and LC suffix pairs, such as T_ReopenUC and T_ReopenLC or T_EditUC and
				/// T_EditLC, hold the same word with an upper-case or lower-case first letter.
				/// </summary>
				public string T_RestartUC="@Neu starten";
				public string T_ReopenUC="@Aufschließen";
				public string T_ReopenLC="@aufschließen";			
				public string T_System="@System";
				public string T_DownloadHistory="@Historie herunterladen";
				public string T_Test="@Test";
				public string T_SystemConfig="@Konfigurationsdatei";
				public string T_ProxyLogon="@Proxy-Anmeldung";
				public string T_AuthInfos="@Anmeldeinformationen";
				public string T_General="@Allgemein";
				public string T_Directories="@Verzeichnisse";
				public string T_Holidays="@Feiertage";
				public string T_StartupDir="@Startverzeichnis der Anwendung";
				public string T_TempDir="@Verzeichnis für temporäre Dateien";
				public string T_UserDir="@Verzeichnis für Benutzerdateien";
				public string T_LayoutDir="@Verzeichnis für gespeicherte Fenster-Anordnungen";
				public string T_DownloadDir="@Verzeichnis für heruntergeladene Dateien";
				public string T_LicenseDir="@Verzeichnis für die Lizenzdatei";
				public string T_AppTemplatesDir="@Verzeichnis für Wordvorlagen des Herstellers";
				public string T_CustomTemplatesDir="@Verzeichnis für Officevorlagen des Kunden";
				public string T_AppReportsDir="@Verzeichnis für Containerberichte";
				public string T_ContainerDir="@Verzeichnis für Containerdateien (Download, Sicherungen etc.)";
				public string T_VendorTemplates="@Herstellervorlagen";
				public string T_VendorTemplateDescription="@Schlüssel / Beschreibung";
				public string T_Language="@Sprache";
				public string T_LanguageDescription="@Sprache der Anwendung";
				public string T_State="@Bundesland";
				public string T_Resources="@Ressourcen";
				public string T_LicenseChange="@Lizenzänderungen";			
				public string T_StateDescription="@Bundesland zur Berechnung des Feiertagskalenders";
				public string T_RefreshIntervall="@Aktualisierung Prüfungen";
				public string T_ManagerTraceLog="@ManagerTraceLog";
				public string T_ManagerTraceLogDescription="@Schaltet das TraceLog für den auditManager an/aus";
				public string T_ServiceTraceLog="@ServiceTraceLog";
				public string T_ServiceTraceLogDesc="@Schaltet das TraceLog für den auditService an/aus";
				public string T_SaveCredentials="@Zugangsdaten speichern";
				public string T_ManualProxyAddress="@Manueller Proxy";
				/// <summary>
				/// The address and port in this description are example wording inside the value.
				/// </summary>
				public string T_ManualProxyAddressDescription="@IP-Addresse und Port des manuellen Proxies in der Form 'http[s]://192.168.72.0:80'";
				public string T_BypassProxyOnLocal="@Lokale Adressen umgehen";
				public string T_BypassProxyOnLocalDescription="@Schaltet die Umgehung des manuellen Proxies für lokale Adressen an/aus";
				/// <summary>
				/// The quoted '0' here is text inside the description and carries no meaning for
				/// the lookup.
				/// </summary>
				public string T_RefreshIntervallDescription="@Intervall in Sek. '0' schaltet die Aktualisierung aus";
				public string T_ServiceURL="@auditService-ListenerPrefix";
				public string T_ServiceURLDescription="@URL des Listeners auf dem auditService-Rechner";
				public string T_RequestTimeout="@Request-Timeout";
				public string T_RequestTimeoutDescription="@BenutzerTimeout in Sek. für die Service-Requests. '0' setzt auf den SystemTimeout (SystemConfig.xml) zurück.";
				public string T_Vendor="@Hersteller";
				public string T_VendorDescription="@Hersteller der Anwendung";
				public string T_Customer="@Kunde";
				public string T_CustomerDescription="@Lizenznehmer der Anwendung";
				public string T_Date="@Datum";
				public string T_DateFrom="@Datum von";
				public string T_DateUntil="@Datum bis";
				public string T_LicenseDateDescription="@Erstellungsdatum der Lizenz";
				public string T_Version="@Version";
				public string T_VersionDB="@DB-Version";
				public string T_VersionService="@Service-Version";
				public string T_VersionManager="@Manager-Version";
				public string T_VersionEditor="@Editor-Version";
				public string T_Applicationversion="@Programmversion";
				public string T_ApplicationversionDescription="@Zeigt die aktuelle Programmversion an<";
				public string T_LicenseDescription="@Lizenzbeschreibung";
				public string T_DownloadTemplateContainer="@Prüfungsvorlage herunterladen";
				public string T_DownloadDataset="@Datenset herunterladen";
				public string T_Download="@Herunterladen";
				public string T_DownloadTV="@Der aktuelle TeamViewer wird heruntergeladen";
				public string T_StartTV="@TeamViewer wird gestartet";
				public string T_UploadLC="@hochladen";
				public string T_DownloadFolder="@Downloadordner";
				public string T_Downloaded="@Die Komponente wurde erfolgreich heruntergeladen";
				public string T_Component="@Komponente";
				/// <summary>
				/// T_NoneFemale and T_NoneMale, like T_AllMaleUC and T_AllFemale further down, are
				/// gender forms of one German word, kept under separate keys.
				/// </summary>
				public string T_All="@Alle";		
				public string T_NoneFemale="@Keine";
				public string T_NoneMale="@Keiner";
				public string T_ConfirmReplacements="@Ersetzen bestätigen";
				public string T_Architecture="@Architektur";
				public string T_ArchitectureDescription="@Zeigt die aktuelle Bit-Architektur für diese Programmversion an";
				public string T_SelectNewTemplate="@neue Vorlage für die Prüfung auswählen";
				public string T_SelectWordTemplate="@Word-Vorlage für den Bericht auswählen";
				public string T_DORVITEC_AM="@dorvitec auditManager";
				public string T_DORVITEC_AE="@dorvitec auditEditor";
				public string T_DORVITEC_AS="@dorvitec auditService";
				public string T_Bookings="@dorvitecBuchungen";
				public string T_AccountingChart="@Kontenplan";
				public string T_AccountingCharts="@Kontenpläne";
				public string T_PositionCalculations="@Positionskalkulationen";
				public string T_Positions="@Positionen";
				public string T_Other="@Sonstige";
				public string T_NewAssessment="@Neue Prüfung";
				public string T_NewAppointment="@Neuer Termin";
				public string T_Calendar="@Kalender";
				public string T_Planning="@Planung";
				public string T_Plannings="@Planungen";
				public string T_Subject="@Gegenstand";
				public string T_Subjects="@Gegenstände";
				public string T_Assessment="@Prüfung";
				public string T_Assessments="@Prüfungen";
				public string T_RunningAssessment="@laufendene Prüfung";
				public string T_LastSynchronized="@Letzte Synchronisation";
				public string T_Datasetname="@Datensetname";
				public string T_Dataset="@Datenset";
				public string T_Datasets="@Datensets";
				public string T_Notes="@Notizen";
				public string T_AdaptionNodes="@Abschnitte";
				public string T_PredictionEfforts="@Aufwände";
				public string T_AdaptionFlags="@Ausblendungen";
				public string T_RepetitionAnswers="@Vorgemerkte Antworten";
				public string T_ExternalReferences="@Referenzen";
				public string T_Permissions="@Berechtigungen";
				public string T_Template="@Vorlage";
				public string T_AssessmentTemplate="@Prüfungsvorlage";
				public string T_AssessmentTemplates="@Prüfungsvorlagen";
				public string T_Templates="@Vorlagen";
				public string T_Usergroup="@Benutzergruppe";
				public string T_Usergroups="@Benutzergruppen";
				public string T_Archive="@Archivieren";
				public string T_Archive2="@Archiv";		
				public string T_AllFiles="@Alle Dateien";
				public string T_DatasetPoint="@DatensetPunkte";
				public string T_DatasetType="@Datensettyp";
				public string T_Content="@Inhalt";
				public string T_Start="@Start";
				public string T_End="@Ende";
				public string T_Activate="@Freigeben";
				public string T_Activated="@Freigegeben";
				public string T_Deactivate="@Sperren";
				public string T_Deactivated="@Gesperrt";
				public string T_Lock="@Abschließen";
				public string T_Locked="@Abgeschlossen";
				public string T_Progress="@Fortschritt";
				public string T_Contains="@Enthalten";
				public string T_ContainsNot="@Nicht enthalten";
				public string T_Copy="@Kopieren";
				public string T_Paste="@Einfügen";
				public string T_Clipboard="@Zwischenablage";
				public string T_SaveLayout="@Anordnung speichern...";
				public string T_LoadLayout="@Anordnung laden...";
				public string T_ResetLayout="@Anordnung zurücksetzen";
				public string T_FreezeLayout="@Anordnen erlauben";
				public string T_More="@Mehr";
				public string T_ShowInactiveUsers="@inaktive Benutzer anzeigen";
				public string T_Special="@Spezial";
				public string T_Proxy="@Proxyserver";
				public string T_Logininfos="@Anmeldeinformationen";
				public string T_Properties="@Eigenschaften";
				public string T_Settings="@Einstellungen";
				public string T_Reconnect="@Neu verbinden";
				public string T_User="@Benutzer";
				public string T_Users="@Benutzer";
				public string T_Username="@Benutzername";
				public string T_Password="@Passwort";
				public string T_Hours="@Stunden";
				public string T_EffortHours="@Aufwand in Stunden";
				public string T_StartingYear="@Startjahr";
				public string T_AbsenceReason="@Abwesenheitsgrund";
				public string T_AbsenceReasons="@Abwesenheitsgründe";
				public string T_AppointmentLabels="@Terminbezeichnungen";
				public string T_EditAppointmentLabel="@Terminbezeichnung bearbeiten";
				public string T_Color="@Farbe";
				public string T_ChooseColor="@Farbe wählen";
				public string T_SystemColor="@Systemfarbe";
				public string T_Default="@Voreingestellt";
				public string T_ShowInListbox="@In Liste anzeigen";
				public string T_Estimation="@Schätzung";
				public string T_AvailableDotxFiles="@verfügbare Vorlagen";
				public string T_Container="@Prüfcontainer";
				public string T_CSVFile="@CSV-Datei";
				public string T_TXTFile="@Text-Datei";
				public string T_RTFile="@Rich-Text-Format";
				public string T_TimeEntries="@Ist-Zeiten";
				public string T_KeyedInTimes="@erfasste Zeiten";
				public string T_KeyedInTime="@Erfasste Zeit";
				public string T_LicenseIsOutOfDate="@Ihre Lizenz ist abgelaufen.";
				/// <summary>
				/// One placeholder, {0}, stands in the sentence before the word for days.
				/// </summary>
				public string T1_LicenseExpireInDays="@Ihre Lizenz läuft in {0} Tagen ab.";
				public string T_DownloadLogFiles="@Logdateien herunterladen";
				public string T_DeleteLogFiles="@Logdateien löschen";
				public string T_SwitchNLogDebugLevel="@LogLevel umschalten";
				public string T_License="@Lizenz";
				public string T_Licenses="@Lizenzen";
				public string T_Exit="@Beenden";
				public string T_View="@Ansicht";
				public string T_Details="@Details";
				public string T_Workspaces="@Arbeitsbereiche";
				public string T_Target="@Ziel";
				public string T_TargetFlag="@Ziel-Kennung";
				public string T_SelectedVariables="@Ausgewählte Variablen";
				public string T_UsersAndGroups="@Benutzer und -gruppen";
				public string T_Effort="@Aufwand in Std.";
				public string T_PredictedEffort="@Geschätzter Aufwand";
				public string T_Availability="@Verfügbarkeit";
				public string T_Workload="@Auslastung";
				public string T_AdjustEffort="@Aufwandsschätzung anpassen";
				public string T_New="@Neu";
				public string T_CreateUC="@Erstellen";
				public string T_PrepareInstallation="@Die Installation wird vorbereitet";
				public string T_Upload="@Hochladen";
				public string T_Created="@Erstellt";
				public string T_CreatedBy="@Erstellt von";
				public string T_EditUC="@Bearbeiten";
				public string T_EditLC="@bearbeiten";
				public string T_Delete="@Löschen";
				public string T_InstallDataset="@Datenset installieren";
				public string T_Set="@Setzen";
				public string T_DownloadCenter="@Download-Center";
				public string T_DownloadLink="@Download-Link";
				public string T_Link="@Link";
				public string T_Forum="@Forum";
				public string T_Replace="@Ersetzen";
				public string T_EditValues="@Werte bearbeiten";
				public string T_Export="@Export";
				public string T_Import="@Import";
				public string T_Save="@Speichern";
				public string T_Cancel="@Abbrechen";
				public string T_Close="@Schließen";
				public string T_CloseAll="@Alle schließen";
				public string T_RemindAgain="@Erneut erinnern";
				public string T_SnoozeLabel="@Klicken Sie auf 'Erneut erinnern' um erneut erinnert zu werden in";
				public string T_RefreshUC="@Aktualisieren";
				public string T_RefreshLC="@aktualisieren";
				public string T_RefreshAll="@Alle";
				public string T_AssessmentStatistics="@Prüfungsstatistiken";
				public string T_UserStatistics="@Benutzerstatistiken";
				public string T_ModifiedBy="@Geändert von";
				public string T_Charged="@Abgerechnet";
				public string T_ArchivedBy="@Archiviert von";
				public string T_Skipped="@Übersprungen";
				public string T_ReplaceExcistingValues="@Vorhandene Werte überschreiben";
				public string T_IgnoreUnsetValues="@Nicht gesetzte Werte der Quelle überspringen";
				public string T_OpenUC="@Öffnen";
				public string T_OpenCSV="@CSV-Datei öffnen";
				public string T_Accept="@Übernehmen";
				public string T_Report="@Endbericht";
				public string T_BuildLC="@erzeugen";			
				public string T_BuildUC="@Erzeugen";
				public string T_InstallLC="@installieren";
				public string T_InstallUC="@Installieren";
				public string T_Today="@Heute";
				public string T_Clear="@Leeren";
				public string T_RemoveAll="@Alle Benutzerzuordnungen entfernen";
				public string T_RemoveUC="@Entfernen";
				public string T_ClassTreeFilter_="@Filtern nach:";
				public string T_CreateAssessment="@Prüfung erstellen";
				public string T_CreatingAssessment="@Die Prüfung wird estellt...";
				public string T_CopyingAssessment="@Die Prüfung wird kopiert...";
				public string T_ArchivingAssessment="@Die Prüfung wird archiviert...";
				public string T_IsCopy="@Kopie";
				public string T_ApplyUserAssignments="@Berechtigungen werden angewendet";
				public string T_EditAssessment="@Prüfung bearbeiten";
				public string T_EditArchivedAssessment="@Archivierte Prüfung bearbeiten";
				public string T_ActionsetCreateFrom="@erstellen aus";
				public string T_ActionsetApplyTo="@anwenden auf";
				public string T_ApplyDataset="@Datenset importieren";
				public string T_ActionsetsApply="@Datensets importieren";
				public string T_Online="@Verbunden";
				public string T_Offline="@Getrennt";
				public string T_Status="@Status";
				public string T_Info="@Info";
				public string T_Information="@Information";
				public string T_Label="@Bezeichnung";
				public string T_Type="@Typ";
				public string T_Selection="@Auswahl";
				public string T_RepitionAnswersOnly="@Nur vorgemerkte Antworten";
				public string T_ShowDifferentIdentities="@Vorlagen anderer Rechtsstände anzeigen";
				public string T_Values="@Werte";
				public string T_Variable="@Variable";
				public string T_Variables="@Variablen";
				public string T_Elements="@Elemente";
				public string T_UserAssigned="@Erfasst";
				public string T_Done="@Erledigt";
				public string T_OptionalAssigned="@Optional";
				public string T_Path="@Pfad";
				public string T_ImportAssigned="@Importiert";
				public string T_NotConfirmed="@nicht bestätigt";
				public string T_Unassigned="@Offen";
				public string T_UserGroupUnassigned="@nicht zugewiesen";
				public string T_ClearAssessmentContent="@Inhalte zurücksetzen";
				public string T_ClearAssessmentValues="@Werte zurücksetzen";
				public string T_ClearingAssessmentValues="@Die Werte werden zurückgesetzt";
				public string T_ClearAssessmentNotes="@Notizen zurücksetzen";
				public string T_ClearingAssessmentNotes="@Die Notizen werden zurückgesetzt";
				public string T_ClearAssessmentReferences="@Referenzen zurücksetzen";
				public string T_ClearingAssessmentReferences="@Die Referenzen werden zurückgesetzt";
				public string T_ClearAdaptionNodes="@Abschnitte zurücksetzen";
				public string T_ClearingAdaptionNodes="@Die Abschnitte werden zurückgesetzt";
				public string T_ClearAdaptionFlags="@Ausblendungen zurücksetzen";
				public string T_ClearingAdaptionFlags="@Die Ausblendungen werden zurückgesetzt";
				public string T_ClearAssessmentPermissions="@Berechtigungen löschen";
				public string T_ClearingAssessmentPermissions="@Die Berechtigungen werden gelöscht";
				public string T_VariableUserCount="@Anz. Fragen";
				public string T_SelectDotx="@Word-Vorlage auswählen";
				public string T_ImportFiles="@Schnittstellendateien";
				public string T_Preview="@Vorschau";
				public string T_DataTree="@Datenstruktur";
				public string T_SelectActionset="@Datenset auswählen";
				public string T_SelectFile="@Datei auswählen";
				public string T_Auditmanager="@AM-Lizenz";
				public string T_Auditeditor="@AE-Lizenz";
				public string T_Datasource="@Datenquelle";
				public string T_Source="@Quelle";
				public string T_VarCount="@Anzahl Variablen";
				public string T_AvailableTargets="@Ziel-Kennung";
				public string T_Name="@Name";
				public string T_InGroup="@in Gruppe";
				public string T_WinLogin="@Windows-Login";
				public string T_WinLogins="@Windows-Logins";
				public string T_LicensedWinLogins="@Benutzerinformationen";
				public string T_Identity="@Identität";
				public string T_ContainedFiles="@Enthaltenen Dateien";
				public string T_OpeningAssessmentContainer="@Der Prüfcontainer wird geöffnet";
				public string T_ClosingAssessmentContainer="@Der Prüfcontainer wird geschlossen";
				public string T_Work="@Tätigkeit";
				public string T_Description="@Beschreibung";
				public string T_CreateDate="@Erstellt am";
				public string T_ModifyDate="@Geändert am";
				public string T_LastModified="@Letzte Änderung am";
				public string T_ArchiveDate="@Archiviert am";
				public string T_Icon="@Symbol";
				public string T_Count="@Anzahl";
				public string T_LastLogin="@Letzte Anmeldung";
				public string T_Options="@Optionen";
				public string T_RemoteSupport="@Fernwartung";
				public string T_UpdateUC="@Aktualisieren";
				public string T_UpdateLC="@aktualisieren";
				public string T_Updates="@Aktualisierungen";
				public string T_Sum="@Summe";
				public string T_Group="@Gruppe";
				public string T_Topics="@Themen";
				public string T_CreateGroup="@Gruppe erstellen";
				public string T_EditGroup="@Gruppe bearbeiten";
				public string T_CreateAppointment="@Termin erstellen";
				public string T_EditAppointment="@Termin bearbeiten";
				public string T_EditAppointmentSeriesDialog="@Terminserie bearbeiten";
				public string T_DeleteAppointmentSeriesDialog="@Terminserie löschen";
				public string T_EditAppointmentSeriesType="@Terminserientyp ändern";
				public string T_DeleteArchivesGroup="@leere Gruppe löschen";
				public string T_CreateSubject="@Gegenstand erstellen";
				public string T_EditSubject="@Gegenstand bearbeiten";
				public string T_EditSubjectOrGroup="@Gegenstand / Gruppe bearbeiten";
				public string T_EditArchiveOrGroup="@Archiv / Gruppe bearbeiten";
				public string T_DeleteSubject="@Gegenstand löschen";
				public string T_CreateUser="@Benutzer erstellen";
				public string T_EditUser="@Benutzer bearbeiten";
				public string T_DeleteUser="@Benutzer löschen";
				public string T_DeleteTemplate="@Prüfungsvorlage löschen";
				/// <summary>
				/// {0} stands between the two words of the label.
				/// </summary>
				public string T1_ReplaceTemplate="@Prüfungsvorlage{0}ersetzen";
				public string T_ReplaceTemplate="@Prüfungsvorlage ersetzen";
				public string T_CreateUsergroup="@Benutzergruppe erstellen";
				public string T_EditUsergroup="@Benutzergruppe bearbeiten";
				public string T_DeleteUsergroup="@Benutzergruppe löschen";
				public string T_CreateDataset="@Datenset erstellen";
				public string T_CreateTimeEntry="@Ist-Zeit erfassen";
				public string T_EditTimeEntry="@Ist-Zeit bearbeiten";
				public string T_DeleteTimeEntries="@Ist-Zeit(en) löschen";
				public string T_CreateAbsenceReason="@Abwesenheitsgrund erfassen";
				public string T_EditAbsenceReason="@Abwesenheitsgrund bearbeiten";
				public string T_DeleteAbsenceReasons="@Abwesenheitsgründe löschen";
				public string T_SetChargedStates="@Ist-Zeit(en) als abgerechnet markieren";
				public string T_RemoveChargedStates="@Ist-Zeit(en) als nicht abgerechnet markieren";
				public string T_EditDataset="@Datenset bearbeiten";
				public string T_EditDatasetOrGroup="@Datenset / Gruppe bearbeiten";
				public string T_InstallTemplate="@Prüfungsvorlage installieren";
				public string T_CopyOfficeTemplates="@Office-Vorlage(n) kopieren";
				public string T_InstallWordTemplate="@Word-Vorlage installieren";
				public string T_InstallExcelTemplate="@Excel-Vorlage installieren";
				public string T_ManageOfficeTemplates="@Office-Vorlagen verwalten";
				public string T_EditOfficeTemplate="@Office-Vorlage bearbeiten";
				public string T_DeleteOfficeTemplates="@Office-Benutzervorlage(n) löschen";
				public string T_RenameOfficeTemplateFile="@Office-Benutzervorlage umbenennen";
				public string T_DownloadOfficeTemplateFiles="@Office-Vorlage(n) herunterladen";
				public string T_InstallDatasetFromFile="@Datenset aus Datei installieren";
				public string T_InstallActionsetFromBookings="@Datenset aus Buchungen installieren";
				public string T_InstallDatasetFromAssessment="@Datenset aus Prüfung installieren";
				public string T_InstallDatasetFromPredictionEfforts="@Datenset aus Aufwänden installieren";
				public string T_Dotxes="@Word-Vorlagen";
				public string T_OfficeTemplates="@Office-Vorlagen";
				public string T_Maintenance="@Wartung";
				public string T_EditPermissions="@Berechtigungen bearbeiten";
				public string T_AddFile="@Datei hinzufügen";
				public string T_Free="@Frei";
				public string T_Assigned="@Zugeordnet";
				public string T_Occupied="@Belegt";
				public string T_Value="@Wert";
				public string T_Appointment="@Termin";		
				public string T_EditAppointmentSeriesOcurrence="@Serientermin bearbeiten";
				public string T_EditAppointmentSeries="@Terminserie bearbeiten";
				public string T_ChangeAppointmentSeries="@Serie ändern";
				public string T_TransformAppointmentToSeries="@in Serie umwandeln";
				public string T_DeleteAppointmentSeries="@Serie entfernen";
				public string T_AppointmentSeries="@Serientermin";
				public string T_AppointmentRecurrencePattern="@Serienmuster";
				public string T_AppointmentRecurrenceRange="@Seriendauer";
				public string T_SelectParticipants="@Teilnehmer auswählen";
				public string T_AptSubject="@Betreff";
				public string T_Location="@Ort";
				public string T_Participants="@Teilnehmer";
				public string T_Begin="@Beginn";
				public string T_AllDayUC="@Ganztägig";
				public string T_AllDayLC="@ganztägig";
				public string T_Reminder="@Erinnerung";
				public string T_AppointmentReminder="@Terminerinnerung";
				public string T_Reminders="@Erinnerungen";
				public string T_AppointmentReminders="@Terminerinnerungen";
				public string T_Duration="@Dauer";
				/// <summary>
				/// T_Minute, T_Minutes and T_Minutes2 hold three forms of one unit. T_Minutes2 uses
				/// the (n) plural marker.
				/// </summary>
				public string T_Minute="@Minute";
				public string T_Minutes="@Minuten";
				public string T_Minutes2="@Minute(n)";
				public string T_Hour="@Stunde";
				public string T_Daily="@Täglich";
				public string T_Weekly="@Wöchentlich";
				public string T_Monthly="@Monatlich";
				public string T_Yearly="@Jährlich";
				public string T_AllMaleUC="@Jeden/Alle";
				public string T_AllMaleLC="@jeden/alle";
				public string T_Days="@Tag(e)";
				public string T_EveryWorkday="@Jeden Arbeitstag";
				public string T_AllFemale="@Jede/Alle";
				public string T_Weeks="@Woche(n) am";
				/// <summary>
				/// The weekday names run from Monday to Sunday in field order. Lookup goes by name
				/// only, so this order has no effect on results.
				/// </summary>
				public string T_Monday="@Montag";
				public string T_Tuesday="@Dienstag";
				public string T_Wednesday="@Mittwoch";
				public string T_Thursday="@Donnerstag";
				public string T_Friday="@Freitag";
				public string T_Saturday="@Samstag";
				public string T_Sunday="@Sonntag";
				/// <summary>
				/// T_DayOfMonth and T_MonthCount begin with a full stop right after the @, so each
				/// value is a fragment rather than a standalone word.
				/// </summary>
				public string T_DayOfMonth="@.Tag jedes";
				public string T_MonthCount="@.Monats";
				public string T_MonthCount1="@Monat(e)";
				public string T_OnDate="@Am";
				public string T_EndsOnDate="@Endet am";
				public string T_EndsAfterNumberOfOcurrences="@Endet nach";
				public string T_NoEndDate="@Kein Endedatum";
				public string T_RangeOccurrencesCount="@Terminen";
				public string T_AllYear="@Jedes/Alle";
				public string T_WithIn="@im";
				public string T_YearCount="@Jahr(e)";
				public string T_Month="@Monat";
				public string T_Year="@Jahr";
				public string T_TimeLine="@Zeitlinie";
				public string T_List="@Liste";
				public string T_Tools="@Tools";
				public string T_ContainerOpen="@Prüfcontainer öffnen";
				public string T_CheckOut="@Prüfcontainer herunterladen";
				public string T_RecalcAssessment="@Statistiken berechnen";			
				public string T_UploadAssessment="@Der Prüfcontainer wird hochgeladen";
				public string T_ReplaceAssessmentProgress="@Prüfcontainer hochladen und ersetzen";
				public string T_Notification="@Meldung";
				public string T_DeleteTmpFiles="@Temporäre Dateien löschen";
				public string T_Training="@Schulung";
				public string T_TrainingParticipants="@Teilnehmer";
				public string T_DisplayName="@Anzeigename";
				public string T_ActiveQuestions="@Aktivierte Fragen";
				public string T_QuestionsWithoutPermission="@Fragen ohne Berechtigung";
				public string T_ContainerReport="@Containerbericht";
				public string T_UserReport="@Benutzerbericht";
				public string T_DatasetReport="@Datensetbericht";
				public string T_AssessmentProgress4ActivatedQuestions="@Prüfungsfortschritt für aktivierte Fragen";
				public string T_NumQuestions="@aktive Fragen";
				public string T_Questions="@Fragen";
				public string T_NumReporter="@# Prüfer";
				public string T_AssignmentProgress="@Erfassungsfortschritt";
				public string T_TimeFrame="@Zeitraum";
				public string T_AssessmentInfo="@Prüfungsinformationen";
				public string T_SubjectsInfo="@Gegenstandsinformationen";
				public string T_UserInfo="@Benutzerinformationen";
				public string T_UsergroupInfo="@Benutzergruppenimformationen";
				public string T_DetailsReport="@Detailbericht";
				public string T_LicensedUsers="@Lizensierte Benutzer";
				public string T_DataSetInfo="@Datensetinformationen";
				public string T_ArchiveInfo="@Archivinformationen";
				public string T_GroupInfo="@Gruppeninformationen";
				public string T_NumItems="@Einträge";
				public string T_IncludedFiles="@enthaltene Dateien";
			}
			#endregion T_AllLabels

			#region T_AllProperties
			/// <summary>
			/// Property texts are split into Category, Description and DisplayName, each created by
			/// its own initialiser. Keys read "Properties.Category.T_Dummy" and so on.
			/// </summary>
			public class C_AllProperties
			{
				public C_Category Category=new C_Category();
				public C_Description Description=new C_Description();
				public C_DisplayName DisplayName=new C_DisplayName();
				#region T_Category
				/// <summary>
				/// Each of the three property groups holds only T_Dummy, so that is the only name
				/// below Properties that resolves in any of them.
				/// </summary>
				public class C_Category
				{
					public string T_Dummy="@Dummy";
				}
				#endregion T_Category

				#region T_DisplayName
				public class C_DisplayName
				{
					public string T_Dummy="@Dummy";
				}
				#endregion T_DisplayName

				#region T_Description
				public class C_Description
				{
					public string T_Dummy="@Dummy";
				}
				#endregion T_Description
			}
			#endregion T_AllProperties
			/// <summary>
			/// The five group fields give the only valid first segments of a key. Their names
			/// differ from the class names: ToolTips for C_Tooltips, Messages for C_AllMessages,
			/// Labels for C_AllLabels, Properties for C_AllProperties. Each is created once per
			/// C_AllText instance.
			/// </summary>
			public C_Tooltips ToolTips=new C_Tooltips();
			public C_AllProperties Properties=new C_AllProperties();
			public C_AllMessages Messages=new C_AllMessages();
			public C_AllLabels Labels=new C_AllLabels();
			/// <summary>
			/// Specials is the fifth root group. Its initialiser runs last of the five, after the
			/// nested declarations, when C_AllText is constructed.
			/// </summary>
			public C_Specials Specials=new C_Specials();
		}
		#endregion T_AllText
	}
	#endregion C_AllText
}
