''' <summary>
''' Angaben zum Besitzer eines Herstellerschlüssels.
''' </summary>
<Serializable()>
Public Class OwnerKeyInfo
    Private msCompany As String

    Public Property Company As String
        Get
            Return msCompany
        End Get
        Set(value As String)
            msCompany = value
        End Set
    End Property
End Class
