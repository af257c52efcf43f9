' Rewrites existing dataset files so they match their records, one class per kind of dataset. The
' value, note and external-reference classes each read the file at psFQLockFile as UTF-8 and
' deserialize it from XML. They copy Name and Description from the record into the series and set
' the record's ElementCount from the series' Actions. Then they serialize the series and overwrite
' the same file.
Imports System.IO
Imports System.Text
Imports AuditData
Imports AuditData.Merge.Series
Imports AuditHandler
Imports auditDAO.Records

Namespace Net.Complex
Public Class UpdateValueSet
	Inherits BaseUpdateDataset

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "UpdateValueSet"
		End Get
	End Property

	Protected Overrides ReadOnly Property FileExtension() As String
		Get
			Return ".aevalues"
		End Get
	End Property

	''' <summary>
	''' Both the file and poDSR are changed: the file gets the record's name and description, and
	''' the record gets the file's action count.
	''' </summary>
	Protected Overrides Sub UpdateDataset(
		ByVal psFQLockFile As String,
		ByVal poDSR As DatasetsRecord
	)

		Dim oVData As ValuesSeries = Nothing

		' A file that does not deserialize into a ValuesSeries yields Nothing, which becomes an
		' ERR_ exception naming the dataset.
		Using sr As New StreamReader(psFQLockFile, Encoding.UTF8)
			oVData = StringToObject(sr.ReadToEnd.ToString, GetType(AuditData.Merge.Series.ValuesSeries), DeSerializationType.XML)
			If oVData Is Nothing Then
				Throw New System.Exception($"ERR_Das Datenset '{poDSR.Name}' konnte nicht geladen werden")
			End If
		End Using

		With oVData
			.Name = poDSR.Name
			.Description = poDSR.Description
			' Actions must be non-Nothing here; a file with 12 actions sets ElementCount to 12.
			poDSR.ElementCount = .Actions.Count
		End With

		Dim sData As String = Me.ObjectToString(oVData, DeSerializationType.XML)

		' Opened only after the reader's Using has closed the file, so the same path can be
		' truncated and rewritten.
		Using sw As New StreamWriter(psFQLockFile, False)
			sw.Write(sData)
		End Using

	End Sub

End Class

Public Class UpdateNoteSet
	Inherits BaseUpdateDataset

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "UpdateNoteSet"
		End Get
	End Property

	Protected Overrides ReadOnly Property FileExtension() As String
		Get
			Return ".aenotes"
		End Get
	End Property

	''' <summary>
	''' Same steps as UpdateValueSet, applied to a NotesSeries; poASR receives the new ElementCount.
	''' </summary>
	Protected Overrides Sub UpdateDataset(
		ByVal psFQLockFile As String,
		ByVal poASR As DatasetsRecord
	)

		Dim oNData As NotesSeries = Nothing

		Using sr As New StreamReader(psFQLockFile, Encoding.UTF8)
			' Deserialization returning Nothing is turned into an ERR_ exception with the record's
			' name.
			oNData = StringToObject(sr.ReadToEnd.ToString, GetType(AuditData.Merge.Series.NotesSeries), DeSerializationType.XML)
			If oNData Is Nothing Then
				Throw New System.Exception($"ERR_Das Datenset '{poASR.Name}' konnte nicht geladen werden")
			End If
		End Using

		With oNData
			.Name = poASR.Name
			.Description = poASR.Description

			' Actions must be non-Nothing; its count replaces the record's ElementCount.
			poASR.ElementCount = .Actions.Count
		End With

		Dim sData As String = Me.ObjectToString(oNData, DeSerializationType.XML)

		' Append False truncates the file before the updated XML is written.
		Using sw As New StreamWriter(psFQLockFile, False)
			sw.Write(sData)
		End Using

	End Sub

End Class

Public Class UpdateIndividualizationSet
	Inherits BaseUpdateDataset

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "UpdateIndividualizationSet"
		End Get
	End Property

	Protected Overrides ReadOnly Property FileExtension() As String
		Get
			Return ".aeindivs"
		End Get
	End Property

	Protected Overrides Sub UpdateDataset(
		ByVal psFQLockFile As String,
		ByVal poASR As DatasetsRecord
	)

	End Sub

End Class

Public Class UpdateExternalRefrenceSet
	Inherits BaseUpdateDataset

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "UpdateExternalRefrenceSet"
		End Get
	End Property

	Protected Overrides ReadOnly Property FileExtension() As String
		Get
			Return ".aerefs"
		End Get
	End Property

	''' <summary>
	''' Same steps as UpdateValueSet, applied to an ExternalReferencesSeries read from the ".aerefs"
	''' file.
	''' </summary>
	Protected Overrides Sub UpdateDataset(
		ByVal psFQLockFile As String,
		ByVal poASR As DatasetsRecord
	)

		Dim oERData As ExternalReferencesSeries = Nothing

		Using sr As New StreamReader(psFQLockFile, Encoding.UTF8)
			' A Nothing result from StringToObject becomes an ERR_ exception naming the dataset.
			oERData = StringToObject(sr.ReadToEnd.ToString, GetType(AuditData.Merge.Series.ExternalReferencesSeries), DeSerializationType.XML)
			If oERData Is Nothing Then
				Throw New System.Exception($"ERR_Das Datenset '{poASR.Name}' konnte nicht geladen werden")
			End If
		End Using

		With oERData
			.Name = poASR.Name
			.Description = poASR.Description

			' Actions must be non-Nothing here; the record's ElementCount follows the file's
			' action count.
			poASR.ElementCount = .Actions.Count
		End With

		Dim sData As String = Me.ObjectToString(oERData, DeSerializationType.XML)

		' Rewrites the file in place once the reader has released it.
		Using sw As New StreamWriter(psFQLockFile, False)
			sw.Write(sData)
		End Using

	End Sub

End Class
End Namespace
