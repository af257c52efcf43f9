Imports System.IO
Imports System.Text
Imports AuditData.Merge.Series
Imports auditDAO.Records

Namespace Net.Complex
  Public Class UpdateAdaptionFlagSet
    Inherits BaseUpdateDataset

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "UpdateAdaptionFlagSet"
      End Get
    End Property

    ''' <summary>
    ''' This extension must match FileExtension of InstallAdaptionFlagSetFromAssessment.
    ''' </summary>
    Protected Overrides ReadOnly Property FileExtension As String
      Get
        Return ".aeflags"
      End Get
    End Property

    ''' <summary>
    ''' Same steps as UpdatePermissionSet, applied to a .aeflags file: the name and description
    ''' come from the record, the record's element count from the file's actions.
    ''' </summary>
    Protected Overrides Sub UpdateDataset(psFQLockFile As String, poASR As DatasetsRecord)
      Dim loFlags As AdaptionFlagSeries = Nothing
      ' The file is read in full and the reader is closed before the same path is overwritten
      ' below.
      Using loSR As New StreamReader(psFQLockFile, Encoding.UTF8)
        loFlags = StringToObject(loSR.ReadToEnd.ToString, GetType(AdaptionFlagSeries), DeSerializationType.XML)
        If loFlags Is Nothing Then
          Throw New Exception(String.Format("ERR_Das Datenset '{0}' konnte nicht geladen werden", poASR.Name))
        End If
      End Using

      With loFlags
        .Name = poASR.Name
        .Description = poASR.Description
        ' poASR is changed in place, so the caller sees the new count.
        poASR.ElementCount = .Actions.Count
      End With

      Dim lsData As String = ObjectToString(loFlags, DeSerializationType.XML)
      ' Passing False overwrites the lock file with the re-serialized set instead of appending to
      ' it.
      Using loSW As New StreamWriter(psFQLockFile, False)
        loSW.Write(lsData)
      End Using

    End Sub

  End Class

End Namespace
