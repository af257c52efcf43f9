' Binds DAODelete to UsergroupsRecord and supplies the fixed values the interchanger framework
' reads. Request duration and load are both 0.01, no busy info is thrown, and the action key is
' "DAODeleteUsergroups". All deletion behaviour comes from DAODelete.
Imports ServiceInterchanger.Interchangers.Net
Imports auditDAO.Records

Namespace Net.Simple.Posts
    Public Class DAODeleteUsergroups
        Inherits DAODelete(Of UsergroupsRecord)


        ''' <summary>
        ''' Has its own logger, so log lines carry this class's name.
        ''' </summary>
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property
        Public Overrides Function RequestDuration() As Double
            Return 0.01
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function


        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAODeleteUsergroups"
            End Get
        End Property
    End Class
End Namespace
