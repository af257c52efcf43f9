Imports ServiceInterchanger.Interchangers.Net
Imports auditDAO.Records

' Update assessment happens through the API, it needs to lock on all kind of stuff
Namespace Net.Simple.Posts
    Public Class DAOUpdateAssessments
        Inherits DAOUpdate(Of AssessmentsRecord)

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()


        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        ''' <summary>
        ''' Uses the same duration, load and busy values as DAOUpdateUsergroups.
        ''' </summary>
        Public Overrides Function RequestDuration() As Double
            Return 0.03
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.02
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns the set of locks that needs to be acquired before this interchanger starts modifying the indicated records/objects.
        ''' When your interchanger wants to modify, an Assessment it also modifies the assessments XML files, so create a chain that contains a filelock and a recordlock.
        ''' </summary>
        ''' <remarks>This is not an override because T is assessmentsrecord, but a function with the additional poAssessmentGuid parameter for resolving the locks</remarks>
        Public Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poAssessmentGuid As Guid) As ICLockChain
            ' Both locks take the chain's OwnerID, the same PerformanceFactor, pdDuration and
            ' psWinUser, so the record and its XML file are held under one owner for one duration.
            Dim loLockChain As New ICLockChain(poLockOwner)
            With loLockChain.Locks
                ' The record lock is added ahead of the file lock. The file lock is keyed by
                ' AssessmentsFolder and the file name GetAssessmentFilename gives for the same
                ' GUID.
                .Add(New ICAssessmentRecordLock(loLockChain.OwnerID, poAssessmentGuid, Interchanger.PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLock(loLockChain.OwnerID, Interchanger.TargetFolders.AssessmentsFolder,
                                     GetAssessmentFilename(poAssessmentGuid), Interchanger.PerformanceFactor, pdDuration, psWinUser))
            End With
            Return loLockChain
        End Function

        ''' <summary>
        ''' Matches the class name, like the other interchangers.
        ''' </summary>
        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOUpdateAssessments"
            End Get
        End Property

    End Class
End Namespace
