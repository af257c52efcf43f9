' Rewrites a permission set's .aeperms file during a dataset update. It loads the file's XML into
' a PermissionsSeries and copies the record's name and description into it. It then sets the
' record's ElementCount from the number of actions and writes the XML back over the file.
Imports System.IO
Imports NLog
Imports AuditData.Merge.Series
Imports auditDAO.Records
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex
  Public Class UpdatePermissionSet
    Inherits BaseUpdateDataset

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "UpdatePermissionSet"
      End Get
    End Property

    Protected Overrides ReadOnly Property FileExtension As String
      Get
        Return ".aeperms"
      End Get
    End Property

    Protected Overrides Sub UpdateDataset(psFQLockFile As String, poASR As DatasetsRecord)
      Dim loResponseObj As PermissionsSeries = Nothing
      Dim lsRequest As String
      ' The reader is closed before the writer opens the same path, so the overwrite does not
      ' collide with an open file handle.
      Using loSR As StreamReader = New StreamReader(psFQLockFile, System.Text.Encoding.UTF8)
        loResponseObj = StringToObject(loSR.ReadToEnd.ToString, GetType(PermissionsSeries), DeSerializationType.XML)
        If loResponseObj Is Nothing Then
          Throw New Exception(String.Format("ERR_Das Datenset '{0}' konnte nicht geladen werden", poASR.Name))
        End If
      End Using

      With loResponseObj
        .Name = poASR.Name
        .Description = poASR.Description
        poASR.ElementCount = .Actions.Count
      End With

      lsRequest = ObjectToString(loResponseObj, DeSerializationType.XML)
      Using loSW As New StreamWriter(psFQLockFile, False)
        loSW.Write(lsRequest)
      End Using

    End Sub

  End Class

End Namespace
