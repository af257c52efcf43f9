' Refreshes a predicted-effort dataset file so that its stored name and description match the
' DatasetsRecord. It also writes the series' action count back into that record.
Imports AuditData
Imports AuditData.Merge.Series
Imports auditDAO.Records
Imports System.IO
Imports System.Text

Namespace Net.Complex

    Public Class UpdatePredictedEffortSet
        Inherits BaseUpdateDataset


        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "UpdatePredictedEffortSet"
            End Get
        End Property

        Protected Overrides ReadOnly Property FileExtension As String
            Get
                Return ".aepefforts"
            End Get
        End Property

        ''' <summary>
        ''' Reads the file as UTF-8, updates the series, then rewrites the same path in full. If the
        ''' file cannot be deserialized, it throws an ERR_ message and leaves the file untouched.
        ''' </summary>
        Protected Overrides Sub UpdateDataset(psFQLockFile As String, poASR As DatasetsRecord)
            Dim sSeriesXML As String
            Dim oSeries As PredictedEffortSeries = Nothing
            'read
            '=====
            Using oSR As New StreamReader(psFQLockFile, Encoding.UTF8)
                oSeries = StringToObject(oSR.ReadToEnd.ToString, GetType(PredictedEffortSeries), InterchangerNET.DeSerializationType.XML)
                If oSeries Is Nothing Then Throw New Exception($"ERR_Das Datenset '{poASR.Name}' konnte nicht geladen werden")
            End Using

            'update
            '======
            With oSeries
                .Name = poASR.Name
                .Description = poASR.Description
                ' poASR is changed in place, so the caller sees the new ElementCount.
                poASR.ElementCount = .Actions.Count
            End With

            'write
            '=====
            sSeriesXML = ObjectToString(oSeries, InterchangerNET.DeSerializationType.XML)
            Using oSW As New StreamWriter(psFQLockFile, False)
                oSW.Write(sSeriesXML)
            End Using

        End Sub

    End Class

End Namespace
