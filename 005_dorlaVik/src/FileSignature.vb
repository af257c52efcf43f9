Imports System.Xml.Serialization

''' <summary>
''' Signatur einer Datei, deren Pfad relativ zum Basisverzeichnis gespeichert wird.
''' </summary>
<Serializable()>
Public Class FileSignature
    Private msFilename As String
    Private msSignature As String

    Public Sub New()

    End Sub

    ''' <param name="psFilename">Pfad relativ zum Basisverzeichnis</param>
    Public Sub New(ByVal psFilename As String)
        msFilename = psFilename
    End Sub

    Public Property Filename As String
        Get
            Return msFilename
        End Get
        Set(value As String)
            msFilename = value
        End Set
    End Property

    ''' <summary>
    ''' Signatur der Dateibytes als B64
    ''' </summary>
    Public Property Signature As String
        Get
            Return msSignature
        End Get
        Set(value As String)
            msSignature = value
        End Set
    End Property

    ''' <summary>
    ''' Signaturtext, wie er in die Signatur der Lizenzdatei eingeht
    ''' </summary>
    <XmlIgnore()>
    Public ReadOnly Property a As String
        Get
            Return msSignature
        End Get
    End Property

    ''' <summary>
    ''' Prüft die Datei unter dem Basisverzeichnis gegen die Signatur
    ''' </summary>
    ''' <param name="psBasePath">Basisverzeichnis (mit abschließendem Trenner)</param>
    ''' <param name="poOwnerKey">Besitzer-Schlüssel</param>
    Public Function Verifiy(ByVal psBasePath As String, ByVal poOwnerKey As VendorKey) As Boolean
        Dim sFile As String = psBasePath & msFilename
        If Not IO.File.Exists(sFile) Then Return False

        Return poOwnerKey.VerifySignature(FileHandler.LoadFileByte(sFile), msSignature)
    End Function

    ''' <summary>
    ''' Prüft die Datei unter dem Basisverzeichnis gegen die Signatur
    ''' </summary>
    ''' <param name="psBasePath">Basisverzeichnis (mit abschließendem Trenner)</param>
    ''' <param name="psPublicKey">Public Key als XML</param>
    Public Function Verifiy(ByVal psBasePath As String, ByVal psPublicKey As String) As Boolean
        Dim sFile As String = psBasePath & msFilename
        If Not IO.File.Exists(sFile) Then Return False

        Dim loVerifyHandler As VerifyHandler = New VerifyHandler
        Return loVerifyHandler.VerifySignature(FileHandler.LoadFileByte(sFile), msSignature, psPublicKey)
    End Function
End Class
