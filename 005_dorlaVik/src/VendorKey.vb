Imports System.Security.Cryptography
Imports System.Xml.Serialization

''' <summary>
''' Vendor RSA key pair used to sign license content and verify signatures. It is persisted as XML,
''' AES-encrypted with a fixed password.
''' </summary>
<Serializable()> Public Class VendorKey
    ''' <summary>
    ''' Key size passed to every RSACryptoServiceProvider created here; FromXmlString then loads the
    ''' stored parameters into it.
    ''' </summary>
    Private Const MI_keySize As Integer = 4096
    Private msKey As String
    Private moGuid As Guid
    Private moCreatedAt As DateTime
    Private moOwner As OwnerKeyInfo
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Holds ToXmlString(True) output, private parameters included, so serializing a VendorKey
    ''' writes the private key; GetPublicKey gives the public part.
    ''' </summary>
    Public Property PK As String
        Get
            Return msKey
        End Get
        Set(value As String)
            msKey = value
        End Set
    End Property

    Public Property CreatedAt As DateTime
        Get
            Return moCreatedAt
        End Get
        Set(value As DateTime)
            moCreatedAt = value
        End Set
    End Property

    Public Property Owner As OwnerKeyInfo
        Get
            Return moOwner
        End Get
        Set(value As OwnerKeyInfo)
            moOwner = value
        End Set
    End Property

    Public Property Guid As Guid
        Get
            Return Me.moGuid
        End Get
        Set(value As Guid)
            moGuid = value
        End Set
    End Property

    ''' <summary>
    ''' Each construction gets a new Guid; CreateNew then sets CreatedAt.
    ''' </summary>
    Protected Sub New(psKey As String, poInfo As OwnerKeyInfo)
        msKey = psKey
        moOwner = poInfo
        moGuid = Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' Throws unless the password matches the fixed value; otherwise generates a new 4096-bit pair
    ''' and wraps its full XML.
    ''' </summary>
    Public Shared Function CreateNew(poOwnerInfo As OwnerKeyInfo, psPassword As String) As VendorKey
        If Not psPassword = "<VENDOR_KEY_CREATE_PASSWORD>" Then
            Throw New Exception("Can not create VendorKey - invalid password.")
        End If

        Dim koNew As RSACryptoServiceProvider = New RSACryptoServiceProvider(MI_keySize)
        CreateNew = New VendorKey(koNew.ToXmlString(True), poOwnerInfo)
        CreateNew.CreatedAt = DateTime.Now
    End Function

    ''' <summary>
    ''' Returns only the public parameters as XML, the form taken by
    ''' LicenseFile.VerifySignature(String) and CheckAll(String, String).
    ''' </summary>
    Public Function GetPublicKey() As String
        Dim loKey As RSACryptoServiceProvider = New RSACryptoServiceProvider(MI_keySize)
        loKey.FromXmlString(msKey)
        Return loKey.ToXmlString(False)
    End Function

    ''' <summary>
    ''' Serializes to XML, encrypts with CryptoHandler.EncryptAES using the default salt, and writes
    ''' the text; Load reverses the same steps.
    ''' </summary>
    Public Sub Save(psfilename As String)
        Dim loSerializer As XmlSerilizationHandler(Of VendorKey) = New XmlSerilizationHandler(Of VendorKey)
        Dim lsVendorKey As String = loSerializer.SerializeToString(Me)
        Dim lsEncrypted As String = CryptoHandler.EncryptAES(lsVendorKey, "<VENDOR_KEY_FILE_PASSWORD>")
        FileHandler.SaveToFile(psfilename, lsEncrypted)
    End Sub
    ''' <summary>
    ''' Replaces the owner information before saving it.
    ''' </summary>
    Public Sub Save(psfilename As String, poOwnerInfo As OwnerKeyInfo)
        Me.moOwner = poOwnerInfo
        Me.Save(psfilename)
    End Sub
    Public Function SaveToString() As String
        Dim loSerializer As XmlSerilizationHandler(Of VendorKey) = New XmlSerilizationHandler(Of VendorKey)
        Dim lsVendorKey As String = loSerializer.SerializeToString(Me)
        Return CryptoHandler.EncryptAES(lsVendorKey, "<VENDOR_KEY_FILE_PASSWORD>")
    End Function

    Public Shared Function Load(psfilename As String) As VendorKey
        Dim lsRead As String = FileHandler.LoadFileString(psfilename)

        ' A file not produced by Save makes DecryptAES throw its generic decrypting exception.
        Dim lsVendorKey As String = CryptoHandler.DecryptAES(lsRead, "<VENDOR_KEY_FILE_PASSWORD>")
        Dim loSerializer As XmlSerilizationHandler(Of VendorKey) = New XmlSerilizationHandler(Of VendorKey)
        Return loSerializer.LoadFromString(lsVendorKey)
    End Function

    Public Shared Function LoadFromString(psVendorKey As String) As VendorKey

        Dim lsVendorKey As String = CryptoHandler.DecryptAES(psVendorKey, "<VENDOR_KEY_FILE_PASSWORD>")
        Dim loSerializer As XmlSerilizationHandler(Of VendorKey) = New XmlSerilizationHandler(Of VendorKey)
        Return loSerializer.LoadFromString(lsVendorKey)
    End Function

    Public Function CreateSignature(psContent As String) As String
        Dim loByteArray = System.Text.Encoding.UTF8.GetBytes(psContent)
        Return CreateSignature(loByteArray)
    End Function
    ''' <summary>
    ''' Signs SHA-256 of the bytes with RSACryptoServiceProvider, which uses PKCS#1 v1.5 padding. A
    ''' 4096-bit key gives a 512-byte signature, or 684 Base64 characters.
    ''' </summary>
    Public Function CreateSignature(poContent() As Byte) As String
        Dim loKey As RSACryptoServiceProvider = New RSACryptoServiceProvider(MI_keySize)
        Dim loHash As HashHandler = New HashHandler()
        Dim loSignatureByte() As Byte = Nothing
        loKey.FromXmlString(msKey)

        ' Hash and sign the data, using SHA256 for hashing.
        loSignatureByte = loKey.SignData(poContent, CryptoConfig.MapNameToOID("SHA256"))

        Dim lsSign As String = Convert.ToBase64String(loSignatureByte)

        Return lsSign
    End Function
    Public Function VerifySignature(psStringUTF8 As String, psSignatureB64 As String) As Boolean
        Dim loByteArray = System.Text.Encoding.UTF8.GetBytes(psStringUTF8)
        Return VerifySignature(loByteArray, psSignatureB64)
    End Function

    ''' <summary>
    ''' Returns False when the signature does not match the content; malformed Base64 throws from
    ''' FromBase64String instead.
    ''' </summary>
    Public Function VerifySignature(poContent() As Byte, psSignatureB64 As String) As Boolean
        Dim loKey As RSACryptoServiceProvider = New RSACryptoServiceProvider(MI_keySize)
        Dim loHash As HashHandler = New HashHandler()
        loKey.FromXmlString(msKey)

        Dim lbSignOK As Byte() = Convert.FromBase64String(psSignatureB64)

        Return loKey.VerifyData(poContent, New SHA256Managed(), lbSignOK)
    End Function

    ''' <summary>
    ''' Assigns a Guid only when it is empty, so an existing value, which LicenseFile records as
    ''' VendorKeyGuid, is kept.
    ''' </summary>
    Public Sub SetGuid()
        If Me.moGuid = Guid.Empty Then
            Me.moGuid = Guid.NewGuid
        End If
    End Sub

End Class
