' Maps database tables to record classes and describes queries against them, using custom
' attributes read by reflection. Each record class derives from Record, which supplies the Guid
' key ID and two reflection helpers. PropertiesToString walks the public fields and turns every
' field carrying a ColumnName attribute into "column=value". SetRandomData fills every field
' carrying a RandomType attribute with generated test data. The Queries classes hold filters, sort
' orders and column/value pairs as plain data: lists of WhereCondition chains, OrderClause entries
' and ColumnNameValuePair entries.
Imports System.Reflection
Imports auditDAO.Attributes

Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.12.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Wrapped by ApplicationSettingsBase.Synchronized, so the one shared settings object can
        ''' be read and written from several threads.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)

        ''' <summary>
        ''' Returns the single synchronized instance created when the class is first used; every
        ''' caller shares it.
        ''' </summary>
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

''' <summary>
''' Kinds of random values that SetRandomData writes into fields carrying the RandomType attribute.
''' </summary>
Public Enum RandomTypes
	''' <summary>
	''' SetRandomData writes the current local time (Now), not a random date.
	''' </summary>
	[DATE]
	''' <summary>
	''' A whole number from 0 to 999, since the upper bound of Random.Next is exclusive.
	''' </summary>
	NUMERIC
	''' <summary>
	''' A whole number from 0 to 99.
	''' </summary>
	NUMERIC_PROGRESS
	''' <summary>
	''' One of the nine first names in SetRandomData's first list.
	''' </summary>
	NAMES
	''' <summary>
	''' One of the nine entries in SetRandomData's second name list.
	''' </summary>
	FIRMEN
	''' <summary>
	''' A new Guid for each field and each call.
	''' </summary>
	GUID
	''' <summary>
	''' A string of exactly ten characters drawn from letters and digits.
	''' </summary>
	TEXT
End Enum

Namespace Attributes
	''' <summary>
	''' Binds a field to a database column name. AllowMultiple is not set, so a member can carry
	''' only one. PropertiesToString uses this name as the key of each "name=value" pair.
	''' </summary>
	<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property, Inherited:=True)>
	Public Class ColumnName
		Inherits Attribute

		Dim _Name As String
		Public Property Name As String
			Get
				Return _Name
			End Get
			Set(value As String)
				_Name = value
			End Set
		End Property

		Sub New(psName As String)
			_Name = psName
		End Sub
	End Class

	''' <summary>
	''' Has no AttributeUsage, so the defaults apply: any target, one per target, inherited.
	''' SetRandomData looks for it only on fields.
	''' </summary>
	Public Class RandomType
		Inherits Attribute

		Dim _RType As RandomTypes
		Public Property RType As RandomTypes
			Get
				Return _RType
			End Get
			Set(value As RandomTypes)
				_RType = value
			End Set
		End Property

		Sub New(peType As RandomTypes)
			_RType = peType
		End Sub
	End Class
	''' <summary>
	''' Marks a field whose column value is stored encrypted; every record here passes True.
	''' </summary>
	<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property, Inherited:=True)>
	Public Class Encrypted
		Inherits Attribute

		Dim _encrypted As Boolean
		Public Property IsEncrypted As Boolean
			Get
				Return _encrypted
			End Get
			Set(value As Boolean)
				_encrypted = value
			End Set
		End Property

		Sub New(pbEncrypted As Boolean)
			_encrypted = pbEncrypted
		End Sub
	End Class
	''' <summary>
	''' Flags a column as read-only for the applications; DatabaseInfoRecord marks its licence
	''' columns with it.
	''' </summary>
	<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property, Inherited:=True)>
	Public Class ReadOnlyCA
		Inherits Attribute

		Dim _readonly As Boolean
		Public Property IsReadOnly As Boolean
			Get
				Return _readonly
			End Get
			Set(value As Boolean)
				_readonly = value
			End Set
		End Property

		Sub New(pbEncrypted As Boolean)
			_readonly = pbEncrypted
		End Sub
	End Class

	''' <summary>
	''' Lists the record types that depend on the class it is placed on, as an array of Type.
	''' </summary>
	<AttributeUsage(AttributeTargets.Class, Inherited:=True)>
	Public Class DependentChilds
		Inherits Attribute

		Dim _TableTypes() As Type
		Public Property TableTypes As Type()
			Get
				Return _TableTypes
			End Get
			Set(value As Type())
				_TableTypes = value
			End Set
		End Property

		Sub New(poTableTypes As Type())
			_TableTypes = poTableTypes
		End Sub
	End Class

	''' <summary>
	''' Gives the table name of a record class; each concrete record class carries one.
	''' </summary>
	<AttributeUsage(AttributeTargets.Class, Inherited:=True)>
	Public Class TableName
		Inherits Attribute

		Dim _Name As String
		Public Property Name As String
			Get
				Return _Name
			End Get
			Set(value As String)
				_Name = value
			End Set
		End Property

		Sub New(psName As String)
			_Name = psName
		End Sub
	End Class

	''' <summary>
	''' Has no data, so only its presence marks the key field; Record.ID carries it and every record
	''' inherits it.
	''' </summary>
	<AttributeUsage(AttributeTargets.Field, Inherited:=True)>
	Public Class KeyColumn
		Inherits Attribute

		Sub New()

		End Sub
	End Class

	''' <summary>
	''' Marks a Guid field that holds the ID of a record of ParentType. For example,
	''' AssessmentUserRecord.idAssessment points to an AssessmentsRecord.
	''' </summary>
	<AttributeUsage(AttributeTargets.Field, Inherited:=True)>
	Public Class DependentParent
		Inherits Attribute

		Dim _ParentType As Type

		Public Property ParentType As Type
			Get
				Return _ParentType
			End Get
			Set(value As Type)
				_ParentType = value
			End Set
		End Property

		Sub New(poParentType As Type)
			_ParentType = poParentType
		End Sub

	End Class
End Namespace

Namespace Queries
	Public Enum SortTypes
		Ascending = 0
		Descending = 1
	End Enum

	Public Enum ConditionOperators
		Equal = 0
		NotEqual = 1
	End Enum

	''' <summary>
	''' One sort key of a Query: a column name and a direction.
	''' </summary>
	Public Class OrderClause
		Public ColumnName As String
		''' <summary>
		''' Keeps Ascending when the parameterless constructor is used.
		''' </summary>
		Public SortType As SortTypes = SortTypes.Ascending
		Sub New(psColumnName As String, peSortType As SortTypes)
			ColumnName = psColumnName
			SortType = peSortType
		End Sub
		Sub New()
		End Sub
	End Class

	''' <summary>
	''' A column name and a value as a pair, kept as plain public fields.
	''' </summary>
	Public Class ColumnNameValuePair
		Public key As String
		Public value As Object
		Sub New(psKey As String, poValue As Object)
			key = psKey
			value = poValue
		End Sub
		Sub New()
		End Sub
	End Class

	''' <summary>
	''' A filter, sort order and column/value set kept as three lists. They start empty, so callers
	''' only add to them.
	''' </summary>
	Public Class Query
		''' <summary>
		''' Each entry is the head of a chain of WhereCondition objects linked through AndCondition.
		''' </summary>
		Public OrConditions As New List(Of WhereCondition)
		Public OrderClauses As New List(Of OrderClause)
		Public ColumnNameValuePairs As New List(Of ColumnNameValuePair)
	End Class

	''' <summary>
	''' One column comparison, with an optional link to the next condition in an And chain.
	''' </summary>
	Public Class WhereCondition
		Public ColumnName As String
		Public Value As Object
		Public [Operator] As ConditionOperators
		''' <summary>
		''' Nothing ends the chain; the last condition has Nothing here.
		''' </summary>
		Public AndCondition As WhereCondition

		''' <summary>
		''' Links poCondition after this one and returns poCondition, not Me, so calls can be
		''' chained: a.And(b).And(c) gives a→b→c. Keep a reference to a, because the chained
		''' expression yields c.
		''' </summary>
		Public Function [And](poCondition As WhereCondition) As WhereCondition
			AndCondition = poCondition
			Return poCondition
		End Function

		Sub New()
		End Sub

		''' <summary>
		''' The parameter order is column, operator, value. For example, New WhereCondition("name",
		''' ConditionOperators.Equal, "x").
		''' </summary>
		Sub New(psColName As String, peOperator As ConditionOperators, poValue As Object)
			ColumnName = psColName
			Value = poValue
			[Operator] = peOperator
		End Sub
	End Class
End Namespace

Namespace Records
	''' <summary>
	''' AE licence level: the number behind the "E" in the licence part of UsersRecord.Identity
	''' ("1|login|ME2" gives Manager); "E" alone gives Standard. None is the value of users without
	''' an AE licence.
	''' </summary>
	Public Enum UserLevelAE
		None = 0
		Standard = 1
		Manager = 2
		Developer = 3
	End Enum

	''' <summary>
	''' Base of every table record. It supplies the Guid key and the two reflection helpers, and
	''' both helpers act on the concrete subclass's fields.
	''' </summary>
	Public MustInherit Class Record
		''' <summary>
		''' Serves as the key column "id". The RandomType makes SetRandomData give it a fresh Guid.
		''' </summary>
		<Attributes.ColumnName("id"), Attributes.RandomType(RandomTypes.GUID), Attributes.KeyColumn>
		Public ID As Guid
		''' <summary>
		''' Each thread has its own counter, starting at 0. SetRandomData raises it by one per call.
		''' </summary>
		<ThreadStatic>
		Public Shared Autoincrement As Long = 0

		''' <summary>
		''' Builds "column=value" pairs joined by psDelimiter from every public field that carries a
		''' ColumnName attribute. For example, with ";" it gives "id=&lt;guid&gt;;name=Hans". Fields
		''' without the attribute, such as Autoincrement or the non-column fields of UsersRecord,
		''' are left out.
		''' </summary>
		Public Function PropertiesToString(psDelimiter As String) As String
			Dim lsResult As String = ""

			' GetFields returns the public fields, including the inherited ID. The order of the
			' pairs follows the order reflection returns them in.
			For Each loField As FieldInfo In Me.GetType.GetFields
				Dim loCustomAttribute As Attributes.ColumnName = CType(loField.GetCustomAttribute(GetType(Attributes.ColumnName)), Attributes.ColumnName)

				If loCustomAttribute IsNot Nothing Then
					' Calls ToString on the field value, so a string field that is Nothing raises
					' a NullReferenceException.
					lsResult &= loCustomAttribute.Name & "=" & loField.GetValue(Me).ToString & psDelimiter
				End If
			Next

			' Trim removes every leading and trailing character found in psDelimiter, which drops
			' the final delimiter. A first or last value that begins or ends with one of those
			' characters loses them too.
			lsResult = lsResult.Trim(psDelimiter.ToCharArray)

			Return lsResult
		End Function

		''' <summary>
		''' Fills ID and every field with a RandomType attribute with test data, then counts the
		''' call in Autoincrement. Fields without the attribute keep their values.
		''' </summary>
		Public Sub SetRandomData()
			' The seed comes from VB's Rnd() in [0,1) scaled by 100000. For example, 0.5 gives
			' seed 50000.
			Dim lrRandom As New Random(Rnd() * 100000)
			Dim lRandomChars() As Char = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLOMNOPQRSTUVWXYZ0123456789".ToCharArray()
			Dim lsFnames() As String = {"Hans", "Peter", "Walter", "Willi", "David", "Patrick", "Olaf", "Eva", "Julia"}
			Dim lsNames() As String = {"Müller GmbH", "Beispiel AG", "Musterbau", "Schreinerei", "Telekom", "1und1", "Audi", "VW", "ZK"}

			' ID also carries RandomType GUID, so the loop below replaces this Guid with another
			' new one.
			ID = Guid.NewGuid
			For Each loField As FieldInfo In Me.GetType.GetFields
				Dim loProperty As Attributes.RandomType = CType(loField.GetCustomAttribute(GetType(Attributes.RandomType)), Attributes.RandomType)
				If loProperty IsNot Nothing Then
					' Every RandomTypes value has a Case below, so this empty string is always
					' replaced.
					Dim loValue As Object = ""
					Select Case loProperty.RType
						Case RandomTypes.DATE
							loValue = Now()
						Case RandomTypes.NUMERIC
							loValue = lrRandom.Next(0, 1000)
						Case RandomTypes.NUMERIC_PROGRESS
							loValue = lrRandom.Next(0, 100)
						Case RandomTypes.NAMES
							loValue = lsFnames(lrRandom.Next(0, lsFnames.Length))
						Case RandomTypes.FIRMEN
							loValue = lsNames(lrRandom.Next(0, lsNames.Length))
						Case RandomTypes.GUID
							loValue = Guid.NewGuid
						Case RandomTypes.TEXT
							loValue = ""
							' Runs ten times (0 To 9), appending one random character each time.
							For I As Integer = 0 To 9
								loValue = CStr(loValue) & lRandomChars(lrRandom.Next(0, lRandomChars.Length))
							Next
					End Select

					' The generated value must fit the field's type. DATE fields must be Date, the
					' text and name types String, and GUID fields Guid.
					loField.SetValue(Me, loValue)
				End If
			Next
			' Counts finished calls on the current thread only, because the field is ThreadStatic.
			Autoincrement += 1
		End Sub
	End Class

	''' <summary>
	''' Has no RandomType fields, so SetRandomData fills only ID.
	''' </summary>
	<Attributes.TableName("sperrungen")>
	Public Class NamedLocksRecord
		Inherits Record

		<Attributes.ColumnName("name")>
		Public LockName As String
		<Attributes.ColumnName("benutzer")>
		Public LockUser As String
		<Attributes.ColumnName("dauer")>
		Public LockDuration As Double
		<Attributes.ColumnName("zeit")>
		Public LockTime As Date
		<Attributes.ColumnName("besitzerid")>
		Public OwnerID As Guid
	End Class

	<Attributes.TableName("abwesenheitsgruende")>
	Public Class AbsenceReasonsRecord
		Inherits Record

		<Attributes.ColumnName("grund")>
		Public Reason As String
		<Attributes.ColumnName("farbe")>
		Public Color As Integer
		<Attributes.ColumnName("geaendert")>
		Public ModifyDate As Date
		<Attributes.ColumnName("geaendertvon")>
		Public ModifiedBy As String
	End Class

	<Attributes.TableName("benutzerabwesenheiten")>
	Public Class UserAbsencesRecord
		Inherits Record

		<Attributes.ColumnName("id_benutzer")>
		Public UserID As Guid
		<Attributes.ColumnName("id_abwesenheitsgrund")>
		Public ReasonID As Guid
		<Attributes.ColumnName("jahr")>
		Public Year As Integer
		<Attributes.ColumnName("tagdesjahres")>
		Public DayOfYear As Integer
		<Attributes.ColumnName("stunden")>
		Public Hours As Double
		<Attributes.ColumnName("grund")>
		Public Reason As String
		<Attributes.ColumnName("farbe")>
		Public Color As Integer
		<Attributes.ColumnName("abwesenheitsdatum")>
		Public AbsenceDate As Date
		<Attributes.ColumnName("angelegt")>
		Public CreateDate As Date
		<Attributes.ColumnName("angelegtvon")>
		Public CreatedBy As String

	End Class

	<Attributes.TableName("externereferenzen")>
	Public Class ExternalReferencesRecord
		Inherits Record

		<Attributes.ColumnName("id_aufgabe")>
		Public TaskID As Guid
		<Attributes.ColumnName("name")>
		Public [Name] As String
		<Attributes.ColumnName("verknuepfung")>
		Public ReferenceString As String
		<Attributes.ColumnName("geaendert")>
		Public ModifyDate As Date
		<Attributes.ColumnName("geaendertvon")>
		Public ModifiedBy As String
	End Class

	<Attributes.TableName("istzeiten")>
	Public Class TimeEntriesRecord
		Inherits Record

		<Attributes.ColumnName("id_aufgabe")>
		Public TaskID As Guid
		<Attributes.ColumnName("id_benutzer")>
		Public UserID As Guid
		<Attributes.ColumnName("benutzer")>
		Public UserName As String
		<Attributes.ColumnName("winlogin")>
		Public WinUser As String
		<Attributes.ColumnName("datum_von")>
		Public BeginDate As Date
		<Attributes.ColumnName("datum_bis")>
		Public EndDate As Date
		<Attributes.ColumnName("stunden")>
		Public Hours As Double
		<Attributes.ColumnName("taetigkeit")>
		Public Description As String
		<Attributes.ColumnName("geaendert")>
		Public ModifyDate As Date
		<Attributes.ColumnName("geaendertvon")>
		Public ModifiedBy As String
		<Attributes.ColumnName("abgerechnet")>
		Public ChargedFlag As Boolean
		<Attributes.ColumnName("geloescht")>
		Public DeletedFlag As Boolean

	End Class

	''' <summary>
	''' Every column field here carries RandomType, so SetRandomData fills all of them. The
	''' encrypted binding and identity fields get plain ten-character text.
	''' </summary>
	<Attributes.TableName("vorlagen")>
	Public Class TemplatesRecord
		Inherits Record

		<Attributes.ColumnName("angelegt")> _
		<Attributes.RandomType(RandomTypes.DATE)> _
		Public CreateDate As Date
		<Attributes.ColumnName("geaendert")> _
		<Attributes.RandomType(RandomTypes.DATE)> _
		Public ModifyDate As Date
		<Attributes.ColumnName("name")> _
		<Attributes.RandomType(RandomTypes.TEXT)> _
		Public Name As String
		<Attributes.ColumnName("beschreibung")> _
		<Attributes.RandomType(RandomTypes.TEXT)> _
		Public Description As String
		<Attributes.ColumnName("vorlagenbindung")> _
		<Attributes.Encrypted(True)> _
		<Attributes.RandomType(RandomTypes.TEXT)> _
		Public BindingTemplate As String
		<Attributes.ColumnName("herstellerbindung")> _
		<Attributes.Encrypted(True)> _
		<Attributes.RandomType(RandomTypes.TEXT)> _
		Public BindingVendor As String
		<Attributes.ColumnName("kundenbindung")> _
		<Attributes.Encrypted(True)> _
		<Attributes.RandomType(RandomTypes.TEXT)> _
		Public BindingCustomer As String
		''' <summary>
		''' Filled by SetRandomData with a whole number from 0 to 999, even though the field is a
		''' Double.
		''' </summary>
		<Attributes.ColumnName("version")> _
		<Attributes.RandomType(RandomTypes.NUMERIC)> _
		Public Version As Double
		<Attributes.ColumnName("identitaet")> _
		<Attributes.Encrypted(True)> _
		<Attributes.RandomType(RandomTypes.TEXT)> _
		Public Identity As String
	End Class

	''' <summary>
	''' Like TemplatesRecord, every column field carries RandomType. The creator and modifier fields
	''' get random text rather than names.
	''' </summary>
	<Attributes.TableName("planungen")>
	Public Class PlansRecord
		Inherits Record

		<Attributes.ColumnName("angelegt")> _
		<Attributes.RandomType(RandomTypes.DATE)> _
		Public CreateDate As Date
		<Attributes.ColumnName("geaendert")> _
		<Attributes.RandomType(RandomTypes.DATE)> _
		Public ModifyDate As Date
		<Attributes.ColumnName("angelegtvon")> _
		<Attributes.RandomType(RandomTypes.TEXT)> _
		Public CreatedBy As String
		<Attributes.ColumnName("geaendertvon")> _
		<Attributes.RandomType(RandomTypes.TEXT)> _
		Public ModifiedBy As String
		<Attributes.ColumnName("name")> _
		<Attributes.RandomType(RandomTypes.TEXT)> _
		Public Name As String
		<Attributes.ColumnName("beschreibung")> _
		<Attributes.RandomType(RandomTypes.TEXT)> _
		Public Description As String
	End Class

	''' <summary>
	''' Points to three parents through DependentParent: a template, a plan and a subject.
	''' </summary>
	<Attributes.TableName("pruefungen")>
	Public Class AssessmentsRecord
		Inherits Record

		<Attributes.ColumnName("id_vorlage")>
		<Attributes.DependentParent(GetType(TemplatesRecord))>
		Public IdTemplate As Guid

		<Attributes.ColumnName("id_planung")>
		<Attributes.DependentParent(GetType(PlansRecord))>
		Public IdPlan As Guid

		<Attributes.ColumnName("id_gegenstand")>
		<Attributes.DependentParent(GetType(SubjectsRecord))>
		Public IdSubject As Guid

		<Attributes.ColumnName("gegenstand")>
		Public Subject As String

		<Attributes.ColumnName("angelegt")>
		Public CreateDate As Date

		<Attributes.ColumnName("geaendert")>
		Public ModifyDate As Date

		<Attributes.ColumnName("angelegtvon")>
		Public CreatedBy As String

		<Attributes.ColumnName("geaendertvon")>
		Public ModifiedBy As String

		<Attributes.ColumnName("geaendertdurchsync")>
		Public ModifiedBySync As Boolean

		<Attributes.ColumnName("start")>
		Public StartDate As Date

		<Attributes.ColumnName("ende")>
		Public EndDate As Date

		''' <summary>
		''' Typed by the nested AssessmentState enum, whose members carry the explicit values 0 to
		''' 4.
		''' </summary>
		<Attributes.ColumnName("status")>
		Public State As AssessmentState

		<Attributes.ColumnName("vorlageversion")>
		Public TemplateVersion As Double

		<Attributes.ColumnName("vorlagename")>
		Public TemplateName As String

		<Attributes.ColumnName("vorlageidentitaet")>
		Public TemplateIdentity As String

		<Attributes.ColumnName("beschreibung")>
		Public Description As String

		<Attributes.ColumnName("name")>
		Public Name As String

		<Attributes.ColumnName("aktiv_nichterfasst_count")>
		Public ActiveVariablesUnassigned As Integer

		<Attributes.ColumnName("aktiv_importerfasst_count")>
		Public ActiveVariablesImportAssigned As Integer

		<Attributes.ColumnName("aktiv_benutzererfasst_count")>
		Public ActiveVariablesUserAssigned As Integer

		<Attributes.ColumnName("aktiv_optional_count")>
		Public ActiveVariablesOptional As Integer

		<Attributes.ColumnName("aktiv_optionalerfasst_count")>
		Public ActiveVariablesOptionalAssigned As Integer

		<Attributes.ColumnName("aktiv_zurwiederholung_count")>
		Public ActiveVariablesRepetitionAssignments As Integer

		<Attributes.ColumnName("aktiv_zugeordnet_count")>
		Public ActiveVariablesWithPermission As Integer

		<Attributes.ColumnName("aktiv_nichtzugeordnet_count")>
		Public ActiveVariablesWithoutPermission As Integer

		<Attributes.ColumnName("aktiv_variable_count")>
		Public ActiveVariablesTotal As Integer

		<Attributes.ColumnName("aktiv_notizen_count")>
		Public ActiveNotesCount As Integer

		<Attributes.ColumnName("aktiv_referenzen_count")>
		Public ActiveReferencesCount As Integer

		<Attributes.ColumnName("aktiv_ueberarbeitungen_count")>
		Public ActiveAdaptionNodesCount As Integer

		<Attributes.ColumnName("aktiv_ausblendungen_count")>
		Public ActiveAdaptionFlagsCount As Integer

		<Attributes.ColumnName("alle_nichterfasst_count")>
		Public AllVariablesUnassigned As Integer

		<Attributes.ColumnName("alle_importerfasst_count")>
		Public AllVariablesImportAssigned As Integer

		<Attributes.ColumnName("alle_benutzererfasst_count")>
		Public AllVariablesUserAssigned As Integer

		<Attributes.ColumnName("alle_optional_count")>
		Public AllVariablesOptional As Integer

		<Attributes.ColumnName("alle_optionalerfasst_count")>
		Public AllVariablesOptionalAssigned As Integer

		<Attributes.ColumnName("alle_zurwiederholung_count")>
		Public AllVariablesRepetitionAssignments As Integer

		<Attributes.ColumnName("alle_zugeordnet_count")>
		Public AllVariablesWithPermission As Integer

		<Attributes.ColumnName("alle_nichtzugeordnet_count")>
		Public AllVariablesWithoutPermission As Integer

		<Attributes.ColumnName("alle_variable_count")>
		Public AllVariablesTotal As Integer

		<Attributes.ColumnName("alle_notizen_count")>
		Public AllNotesCount As Integer

		<Attributes.ColumnName("alle_referenzen_count")>
		Public AllReferencesCount As Integer

		<Attributes.ColumnName("alle_ueberarbeitungen_count")>
		Public AllAdaptionNodesCount As Integer

		<Attributes.ColumnName("alle_ausblendungen_count")>
		Public AllAdaptionFlagsCount As Integer

		<Attributes.ColumnName("sync_changes_total")>
		Public SyncChangesTotal As Long

		<Attributes.ColumnName("aufwand")>
		Public PredictedEffort As Double

		<Attributes.ColumnName("arbeitstage")>
		Public Workdays As Integer

		Public Enum AssessmentState
			Created = 0
			Activated = 1
			Stopped = 2
			Completed = 3
			Deleted = 4
		End Enum
	End Class

	''' <summary>
	''' Active, WinLogin, LicenseAM, LicenseAE and UserLevelAE have no column: the service fills them
	''' from Identity ("active|login|licences", e.g. "1|login|ME2") and builds Identity from them.
	''' </summary>
	<Attributes.TableName("benutzer")>
	Public Class UsersRecord
		Inherits Record

		<Attributes.ColumnName("name")>
		Public Name As String
		<Attributes.ColumnName("identitaet")>
		<Attributes.Encrypted(True)>
		Public Identity As String
		<Attributes.ColumnName("letzteanmeldung")>
		Public LastLogin As Date
		<Attributes.ColumnName("geaendert")>
		Public ModifyDate As Date
		<Attributes.ColumnName("tagesarbeitsstunden")>
		Public DailyWorkingHours As Double

		''' <summary>
		''' These five fields have no ColumnName, so PropertiesToString skips them.
		''' </summary>
		Public Active As Boolean
		Public WinLogin As String
		Public LicenseAM As Boolean
		Public LicenseAE As Boolean
		Public UserLevelAE As UserLevelAE
	End Class

	<Attributes.TableName("benutzergruppen")>
	Public Class UsergroupsRecord
		Inherits Record

		<Attributes.ColumnName("name")>
		Public Name As String
		<Attributes.ColumnName("beschreibung")>
		Public Description As String
	End Class

	''' <summary>
	''' A link record: each instance joins one user group to one user through two DependentParent
	''' Guids.
	''' </summary>
	<Attributes.TableName("benutzergruppenbenutzer")>
	Public Class UsergroupUserRecord
		Inherits Record

		<Attributes.ColumnName("id_benutzergruppe")>
		<Attributes.DependentParent(GetType(UsergroupsRecord))>
		Public idUsergroup As Guid
		<Attributes.ColumnName("id_benutzer")>
		<Attributes.DependentParent(GetType(UsersRecord))>
		Public idUser As Guid
	End Class

	''' <summary>
	''' Subjects form a tree: Parent holds the ID of the group above, Guid.Empty at the root.
	''' </summary>
	<Attributes.TableName("gegenstaende")>
	Public Class SubjectsRecord
		Inherits Record

		<Attributes.ColumnName("name")>
		Public Name As String
		<Attributes.ColumnName("beschreibung")>
		Public Description As String
		<Attributes.ColumnName("istgruppe")>
		Public IsGroup As Boolean
		''' <summary>
		''' Holds the ID of the parent group record, following the tree described above.
		''' </summary>
		<Attributes.ColumnName("parent")>
		Public Parent As Guid
		<Attributes.ColumnName("angelegt")>
		Public CreateDate As Date
		<Attributes.ColumnName("geaendert")>
		Public ModifyDate As Date
	End Class

	<Attributes.TableName("datensets")>
	Public Class DatasetsRecord
		Inherits Record

		<Attributes.ColumnName("name")>
		Public Name As String
		<Attributes.ColumnName("beschreibung")>
		Public Description As String
		<Attributes.ColumnName("angelegt")>
		Public CreateDate As Date
		<Attributes.ColumnName("geaendert")>
		Public ModifyDate As Date
		<Attributes.ColumnName("angelegtvon")>
		Public CreatedBy As String
		<Attributes.ColumnName("geaendertvon")>
		Public ModifiedBy As String
		<Attributes.ColumnName("istgruppe")>
		Public IsGroup As Boolean
		''' <summary>
		''' Holds the ID of the parent entry, as in SubjectsRecord.
		''' </summary>
		<Attributes.ColumnName("parent")>
		Public Parent As Guid
		<Attributes.ColumnName("typ")>
		Public Type As Integer
		<Attributes.ColumnName("zielpunkt")>
		Public Targetflag As String
		<Attributes.ColumnName("datenquelle")>
		Public Datasource As String
		<Attributes.ColumnName("elementanzahl")>
		Public ElementCount As Integer
	End Class

	''' <summary>
	''' UserInfos holds the users separated by "|", each with ";"-separated fields.
	''' </summary>
	<Attributes.TableName("archive")>
	Public Class ArchivesRecord
		Inherits Record

		<Attributes.ColumnName("name")>
		Public Name As String
		<Attributes.ColumnName("beschreibung")>
		Public Description As String
		<Attributes.ColumnName("istgruppe")>
		Public IsGroup As Boolean
		<Attributes.ColumnName("parent")>
		Public Parent As Guid
		<Attributes.ColumnName("angelegt")>
		Public CreateDate As Date
		<Attributes.ColumnName("geaendert")>
		Public ModifyDate As Date
		<Attributes.ColumnName("angelegtvon")>
		Public CreatedBy As String
		<Attributes.ColumnName("geaendertvon")>
		Public ModifiedBy As String
		<Attributes.ColumnName("start")>
		Public StartDate As Date
		<Attributes.ColumnName("ende")>
		Public EndDate As Date
		<Attributes.ColumnName("gegenstand")>
		Public Subject As String
		<Attributes.ColumnName("vorlagename")>
		Public TemplateName As String
		<Attributes.ColumnName("vorlageversion")>
		Public TemplateVersion As Double
		<Attributes.ColumnName("vorlageidentitaet")>
		Public TemplateIdentity As String
		<Attributes.ColumnName("editorversion")>
		Public EditorVersion As String
		<Attributes.ColumnName("benutzerinfos")>
		Public UserInfos As String
		<Attributes.ColumnName("aktiv_variable_count")>
		Public ActiveVariablesTotal As Integer
		<Attributes.ColumnName("aktiv_nichterfasst_count")>
		Public ActiveVariablesUnassigned As Integer
		<Attributes.ColumnName("aktiv_benutzererfasst_count")>
		Public ActiveVariablesUserAssigned As Integer
		<Attributes.ColumnName("aktiv_importerfasst_count")>
		Public ActiveVariablesImportAssigned As Integer
		<Attributes.ColumnName("aktiv_optional_count")>
		Public ActiveVariablesOptional As Integer
		<Attributes.ColumnName("aktiv_notizen_count")>
		Public ActiveNotesCount As Integer
		<Attributes.ColumnName("aktiv_referenzen_count")>
		Public ActiveReferencesCount As Integer
		<Attributes.ColumnName("aktiv_ueberarbeitungen_count")>
		Public ActiveAdaptionNodesCount As Integer
		<Attributes.ColumnName("aktiv_ausblendungen_count")>
		Public ActiveAdaptionFlagsCount As Integer
	End Class

	''' <summary>
	''' Calendar entries of the scheduler. A changed or deleted occurrence of a series (Type above 1)
	''' keeps the ID of its series in RecurrenceBaseID.
	''' </summary>
	<Attributes.TableName("termine")>
	Public Class AppointmentsRecord
		Inherits Record

		<Attributes.ColumnName("betreff")>
		Public Subject As String
		<Attributes.ColumnName("beschreibung")>
		Public Description As String
		<Attributes.ColumnName("ort")>
		Public Location As String
		<Attributes.ColumnName("start")>
		Public StartDate As Date
		<Attributes.ColumnName("ende")>
		Public EndDate As Date
		<Attributes.ColumnName("ganztaegig")>
		Public AllDay As Boolean
		<Attributes.ColumnName("label")>
		Public Label As Integer
		<Attributes.ColumnName("status")>
		Public Status As Integer
		<Attributes.ColumnName("typ")>
		Public Type As Integer
		<Attributes.ColumnName("wiederholung")>
		Public RecurrenceInfo As String
		<Attributes.ColumnName("erinnerung")>
		Public ReminderInfo As String
		<Attributes.ColumnName("ressourcen")>
		Public ResourceIds As String
		''' <summary>
		''' Matches the ID of the series record for a changed or deleted occurrence.
		''' </summary>
		<Attributes.ColumnName("id_serie")>
		Public RecurrenceBaseID As Guid
		<Attributes.ColumnName("anzahlwiederholungen")>
		Public OccurrenceCount As Integer
		<Attributes.ColumnName("teilnehmer")>
		Public Participants As String
		<Attributes.ColumnName("teilnehmerlogins")>
		Public ParticipantLogins As String
		<Attributes.ColumnName("angelegtvon")>
		Public CreatedBy As String
		<Attributes.ColumnName("geaendertvon")>
		Public ModifiedBy As String
	End Class

	<Attributes.TableName("terminlabels")>
	Public Class AppointmentLabelsRecord
		Inherits Record

		<Attributes.ColumnName("name")>
		Public Name As String
		<Attributes.ColumnName("labelkey")>
		Public Labelkey As Integer
		<Attributes.ColumnName("listindex")>
		Public ListIndex As Integer
		<Attributes.ColumnName("systemfarbe")>
		Public SystemColor As Integer
		<Attributes.ColumnName("benutzerfarbe")>
		Public UserColor As Integer
		<Attributes.ColumnName("inlisteanzeigen")>
		Public ShowInListBox As Boolean
		<Attributes.ColumnName("standardlabel")>
		Public DefaultLabel As Boolean
		<Attributes.ColumnName("geaendert")>
		Public ModifyDate As Date
		<Attributes.ColumnName("geaendertvon")>
		Public ModifiedBy As String
	End Class

	''' <summary>
	''' Links an assessment to a user and holds that user's effort, availability and assignment
	''' counts for the assessment.
	''' </summary>
	<Attributes.TableName("pruefungenbenutzer")>
	Public Class AssessmentUserRecord
		Inherits Record

		<Attributes.ColumnName("id_pruefung")>
		<Attributes.DependentParent(GetType(AssessmentsRecord))>
		Public idAssessment As Guid
		<Attributes.ColumnName("id_benutzer")>
		<Attributes.DependentParent(GetType(UsersRecord))>
		Public idUser As Guid
		<Attributes.ColumnName("aufwand")>
		Public PredictedEffort As Double
		<Attributes.ColumnName("verfuegbarkeit")>
		Public Availability As Double
		<Attributes.ColumnName("letztersync")>
		Public LastSync As Date
		<Attributes.ColumnName("benutzeraktiv")>
		Public UserIsActive As Boolean
		<Attributes.ColumnName("benutzerzugeordnet_count")>
		Public VarsUserAssigned As Integer
		<Attributes.ColumnName("aktiv_benutzerzugeordnet_count")>
		Public ActiveVarsUserAssigned As Integer
		<Attributes.ColumnName("alle_benutzerzugeordnet_count")>
		Public TotalVarsUserAssigned As Integer
		<Attributes.ColumnName("gruppenzugeordnet_count")>
		Public VarsUsergroupsAssigned As Integer
		<Attributes.ColumnName("gruppen_count")>
		Public UserGroupsAssigned As Integer
		<Attributes.ColumnName("benutzererfasst_count")>
		Public VarsUserReported As Integer
	End Class

	''' <summary>
	''' Links an assessment to a user group, with counts of assigned and reported variables.
	''' </summary>
	<Attributes.TableName("pruefungenbenutzergruppen")>
	Public Class AssessmentUsergroupRecord
		Inherits Record

		<Attributes.ColumnName("id_pruefung")>
		<Attributes.DependentParent(GetType(AssessmentsRecord))>
		Public idAssessment As Guid
		<Attributes.ColumnName("id_benutzergruppe")>
		<Attributes.DependentParent(GetType(UsergroupsRecord))>
		Public idUsergroup As Guid
		<Attributes.ColumnName("zugeordnet_count")>
		Public VariablesAssigned As Integer
		<Attributes.ColumnName("erfasst_count")>
		Public VariablesReported As Integer
	End Class

	''' <summary>
	''' The licence groups of a vendor's templates. The bindings are stored encrypted; queries on
	''' them compare with the encrypted value.
	''' </summary>
	<Attributes.TableName("herstellervorlagen")>
	Public Class VendortemplatesRecord
		Inherits Record

		<Attributes.ColumnName("vorlagenbindung")>
		<Attributes.Encrypted(True)>
		Public BindingTemplate As String
		<Attributes.ColumnName("herstellerbindung")>
		<Attributes.Encrypted(True)>
		Public BindingVendor As String
		<Attributes.ColumnName("beschreibung")>
		Public Description As String
	End Class

	''' <summary>
	''' A link record joining a vendor template to a user.
	''' </summary>
	<Attributes.TableName("herstellervorlagenbenutzer")>
	Public Class VendortemplateUserRecord
		Inherits Record

		<Attributes.ColumnName("id_herstellervorlage")>
		<Attributes.DependentParent(GetType(VendortemplatesRecord))>
		Public idVendortemplate As Guid
		<Attributes.ColumnName("id_benutzer")>
		<Attributes.DependentParent(GetType(UsersRecord))>
		Public idUser As Guid
	End Class

	''' <summary>
	''' One row per database. The licence columns are read only for the applications: updating the
	''' record writes State only. LicenseDate has the form "dd.MM.yyyy HH:mm:ss".
	''' </summary>
	<Attributes.TableName("datenbankinfo")>
	Public Class DatabaseInfoRecord
		Inherits Record

		''' <summary>
		''' These two bindings are both Encrypted and ReadOnlyCA.
		''' </summary>
		<Attributes.ColumnName("kundenbindung")>
		<Attributes.Encrypted(True)>
		<Attributes.ReadOnlyCA(True)>
		Public BindingCustomer As String
		<Attributes.ColumnName("herstellerbindung")>
		<Attributes.Encrypted(True)>
		<Attributes.ReadOnlyCA(True)>
		Public BindingVendor As String
		<Attributes.ColumnName("lizenzdatum")>
		<Attributes.ReadOnlyCA(True)>
		Public LicenseDate As String
		<Attributes.ColumnName("version")>
		<Attributes.ReadOnlyCA(True)>
		Public Version As String
		''' <summary>
		''' The only column here without ReadOnlyCA.
		''' </summary>
		<Attributes.ColumnName("bundesland")>
		Public State As String
	End Class

	<Attributes.TableName("systeminfos")>
	Public Class SysteminfosRecord
		Inherits Record

		<Attributes.ColumnName("sysinfo0")>
		Public Sysinfo0 As String
		<Attributes.ColumnName("sysinfo1")>
		Public Sysinfo1 As String
		<Attributes.ColumnName("sysinfo2")>
		Public Sysinfo2 As String
		<Attributes.ColumnName("sysinfo3")>
		Public Sysinfo3 As String
		<Attributes.ColumnName("sysinfod")>
		Public SysinfoD As Date
	End Class

	''' <summary>
	''' Declares no fields of its own, so PropertiesToString gives only "id=&lt;guid&gt;".
	''' </summary>
	<Attributes.TableName("serviceinfo")>
	Public Class ServiceInfoRecord
		Inherits Record
	End Class

	''' <summary>
	''' The requests running in the service; spServiceIsBusy adds them and the interchangers remove
	''' them when done.
	''' </summary>
	<Attributes.TableName("requestqueue")>
	Public Class RequestQueueRecord
		Inherits Record
	End Class

	''' <summary>
	''' Declares no fields beyond the inherited ID, so SetRandomData sets only a new ID.
	''' </summary>
	<Attributes.TableName("variablenrisikomatrix")>
	Public Class VariableRiskmatrixRecord
		Inherits Record
	End Class

End Namespace
