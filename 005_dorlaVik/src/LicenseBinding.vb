''' <summary>
''' Bindung einer Lizenz (z.B. WindowsUserName, MachineName, Domain, MAC, DriveSignature); der Wert
''' kann mehrere, durch Komma getrennte Einträge enthalten.
''' </summary>
<Serializable()>
Public Class LicenseBinding
    Private msName As String
    Private msValue As String

    Public Property Name As String
        Get
            Return msName
        End Get
        Set(value As String)
            msName = value
        End Set
    End Property

    Public Property Value As String
        Get
            Return msValue
        End Get
        Set(value As String)
            msValue = value
        End Set
    End Property
End Class
