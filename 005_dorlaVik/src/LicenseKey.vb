Imports System.Xml.Serialization

''' <summary>
''' Ein Schlüssel einer Lizenzdatei (Name und Wert). Der Wert geht als Text in die Lizenzsignatur ein.
''' </summary>
<Serializable()>
<XmlInclude(GetType(LicenseKeyDateTime))>
Public Class LicenseKey
    Private msName As String
    Private moValue As Object

    Public Property Name As String
        Get
            Return msName
        End Get
        Set(value As String)
            msName = value
        End Set
    End Property

    Public Property Value As Object
        Get
            Return moValue
        End Get
        Set(value As Object)
            moValue = value
        End Set
    End Property
End Class

''' <summary>
''' Lizenzschlüssel mit einem Datum als Wert; die Lizenzsignatur nimmt ihn als "dd.MM.yyyy HH:mm:ss".
''' </summary>
<Serializable()>
Public Class LicenseKeyDateTime
    Inherits LicenseKey
End Class
