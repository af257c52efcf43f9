' Exports an assessment's predicted-effort data into a new dataset file and registers it with a
' dataset record. InstallDataset fills a PredictedEffortSeries from the container's template
' record and tree handlers, then serializes it to XML. It writes that XML to psFQDatasetFile and
' then inserts a DatasetsRecord whose Type comes from this class's FileType.
Imports System.IO
Imports AuditData
Imports AuditData.Merge.Series
Imports auditDAO.Records
Imports AuditHandler

Namespace Net.Complex

    Public Class InstallPredictedEffortSetFromAssessment
        Inherits BaseInstallDatasetFromAssessment

#Region " *** Public override *** "

        Public Overrides ReadOnly Property ActionKey As String
            Get
                ' Spelled 'Prediction', unlike the class name. This exact string is the action
                ' key.
                Return "InstallPredictionEffortSetFromAssessment"
            End Get
        End Property

        Public Overrides Sub InstallDataset(poC As Container, psName As String, psDescription As String, psClassNodeKey As String, pbIgnoreInvertValueFlag As Boolean, psFQDatasetFile As String, psAssessmentname As String, poNewActionsetId As Guid, pbIsReplacement As Boolean, pdtCreateDate As Date, psCreateUser As String, psWinUser As String, psSource As String, psParentGuid As String, pbRepetitionanswersOnly As Boolean)
            Dim oSeries As New PredictedEffortSeries
            With oSeries
                .Name = psName
                .Description = psDescription
                .ExportWinUser = psWinUser
                .ExportDateTime = DateTime.Now
                .Fill(poC.TemplateRecord,
                               poC.DatastoreHandler,
                               poC.ClasstreeHandler,
                               poC.DocumentTreeHandler,
                               poC.DialogTreeHandler)
            End With

            Dim sSeriesXML As String = ObjectToString(oSeries, InterchangerNET.DeSerializationType.XML)
            ' An empty serialization aborts with an ERR_ message before any file is written.
            If String.IsNullOrWhiteSpace(sSeriesXML) Then
                Throw New Exception($"ERR_Das Aufwänden-Datenset konnte nicht aus der Prüfung '{psAssessmentname}') exportiert werden")
            End If

            'Write File
            '==========
            Using oSW As New StreamWriter(psFQDatasetFile, False)
                ' The writer overwrites any existing file (append is False) and writes UTF-8, the
                ' encoding UpdatePredictedEffortSet reads back.
                oSW.Write(sSeriesXML)
                moLogger.Debug("SendResponse.FILE WRITTEN: PredictionEffortSet '{0} 'File '{1}'", psName, psFQDatasetFile)
            End Using

            'Insert Datensatz 
            '================
            Dim oNewPRCT As New DatasetsRecord With
                    {
                        .ID = poNewActionsetId,
                        .Name = psName,
                        .Targetflag = "",
                        .ElementCount = If(oSeries.Actions Is Nothing, 0, oSeries.Actions.Count),
                        .Description = psDescription,
                        .ModifyDate = DateTime.Now
                    }
            ' A replacement keeps the original creation date and creator. A new dataset takes
            ' ModifyDate and psWinUser for both, so its CreateDate equals its ModifyDate.
            oNewPRCT.CreateDate = IIf(pbIsReplacement,
                                      pdtCreateDate,
                                      oNewPRCT.ModifyDate)
            oNewPRCT.ModifiedBy = psWinUser
            oNewPRCT.CreatedBy = IIf(pbIsReplacement,
                                     psCreateUser,
                                     oNewPRCT.ModifiedBy).ToString
            oNewPRCT.Datasource = psSource
            oNewPRCT.Type = FileType
            ' Guid.Parse throws on a malformed parent value, and by this point the dataset file
            ' has already been written.
            oNewPRCT.Parent = Guid.Parse(psParentGuid)

            ' The record's ElementCount is the number of actions in the series, or 0 when Actions
            ' is Nothing.
            InsertDatasetRecord(oNewPRCT)
        End Sub

#End Region

#Region " *** Public Class Level  Metadata *** "

        ''' <summary>
        ''' The same .aepefforts extension is used by the file install, uninstall and update actions
        ''' for predicted efforts.
        ''' </summary>
        Public Overrides ReadOnly Property FileExtension As String
            Get
                Return ".aepefforts"
            End Get
        End Property

        Public Overrides ReadOnly Property FileType As Integer
            Get
                ' Stored as the Type of the inserted dataset record.
                Return DatasetContentType.PredictedEfforts
            End Get
        End Property

#End Region

    End Class


End Namespace
