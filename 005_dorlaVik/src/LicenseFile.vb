Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Management
Imports System.Security.Principal
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' License stored as XML: named keys, file signatures and machine bindings, signed with a
''' VendorKey. Only text built from the three lists is signed, chosen by LicenseFileVersion, so
''' Guid, CreatedAt and VendorKeyGuid are outside the signed content.
''' </summary>
<Serializable()>
Public Class LicenseFile
    Private moVendorKeyGuid As Guid
    Private moGuid As Guid
    Private moCreatedAt As DateTime
    Private moKeyList As List(Of LicenseKey) = New List(Of LicenseKey)
    Private moFileList As List(Of FileSignature) = New List(Of FileSignature)
    Private msSignature As String
    Private moBindings As List(Of LicenseBinding) = New List(Of LicenseBinding)
    ''' <summary>
    ''' Chooses the signed-text format in GetSignatureContent: 0 selects the XML form of
    ''' MeToStringOld, and any other value selects the name=value form. CreateNew sets 1.
    ''' </summary>
    Private moLicenseFileVersion As Integer = 0

    Private moHashHandler As HashHandler = New HashHandler


    ''' <summary>
    ''' Instances come from CreateNew or from deserialization through Load and LoadFromXmlString.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' With AutoLicenseGuid False, Guid stays Guid.Empty until the caller assigns one.
    ''' </summary>
    Public Shared Function CreateNew(Optional AutoLicenseGuid As Boolean = True) As LicenseFile
        Dim loLic As LicenseFile = New LicenseFile
        loLic.moCreatedAt = DateTime.Now
        loLic.LicenseFileVersion = 1
        If AutoLicenseGuid Then
            loLic.Guid = Guid.NewGuid()
        End If

        Return loLic
    End Function

    Public Property LicenseFileVersion As Integer
        Get
            Return moLicenseFileVersion
        End Get
        Set(value As Integer)
            moLicenseFileVersion = value
        End Set
    End Property

    Public Property CreatedAt As DateTime
        Get
            Return moCreatedAt
        End Get
        Set(ByVal value As DateTime)
            moCreatedAt = value
        End Set
    End Property

    Public Property Guid As Guid
        Get
            Return moGuid
        End Get
        Set(ByVal value As Guid)
            moGuid = value
        End Set
    End Property
    Public Property VendorKeyGuid As Guid
        Get
            Return moVendorKeyGuid
        End Get
        Set(ByVal value As Guid)
            moVendorKeyGuid = value
        End Set
    End Property
    Public Property LicenseKeys As List(Of LicenseKey)
        Get
            Return moKeyList
        End Get
        Set(value As List(Of LicenseKey))
            moKeyList = value
        End Set
    End Property
    Public Property FileSignatures As List(Of FileSignature)
        Get
            Return moFileList
        End Get
        Set(value As List(Of FileSignature))
            moFileList = value
        End Set
    End Property
    Public Property LicenseBindings As List(Of LicenseBinding)
        Get
            Return moBindings
        End Get
        Set(value As List(Of LicenseBinding))
            moBindings = value
        End Set
    End Property
    Public Property Signature As String
        Get
            Return msSignature
        End Get
        Set(value As String)
            ' A value is stored only while no signature is held, so the first assignment wins,
            ' including the one made by deserialization. ToXml and Save write msSignature directly
            ' to re-sign.
            If String.IsNullOrEmpty(msSignature) Then msSignature = value
        End Set
    End Property
    Public Function VerifySignature(psPublicKey As String) As Boolean
        VerifySignature = False
        Dim loVerifyHandler As VerifyHandler = New VerifyHandler
        ' Compares the stored signature against the content rebuilt now, so changing any key, file
        ' signature or binding after signing makes this return False.
        Return loVerifyHandler.VerifySignature(GetSignatureContent, msSignature, psPublicKey)
    End Function
    Public Function VerifySignature(poOwnerKey As VendorKey) As Boolean
        ' Same check as above, but uses the key held by a VendorKey instead of a public key
        ' string.
        VerifySignature = poOwnerKey.VerifySignature(GetSignatureContent, msSignature)
    End Function
    ''' <summary>
    ''' The match ignores case by comparing ToUpper forms, and with duplicate names the first in the
    ''' list wins. Returns Nothing when no key matches; a Nothing psName throws.
    ''' </summary>
    Public Function GetLicenseKey(psName As String) As LicenseKey
        For Each koLicenseKey As LicenseKey In Me.moKeyList
            If koLicenseKey.Name.ToUpper = psName.ToUpper Then
                Return koLicenseKey
            End If
        Next
        Return Nothing
    End Function
    Public Function LicenseKeyExists(psName As String) As Boolean
        For Each koLicenseKey As LicenseKey In Me.moKeyList
            If koLicenseKey.Name.ToUpper = psName.ToUpper Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Applies the same case-insensitive name rule as GetLicenseKey, but searches the bindings.
    ''' </summary>
    Public Function LicenseBindingExists(psName As String) As Boolean
        For Each olicenseBind As LicenseBinding In Me.moBindings
            If olicenseBind.Name.ToUpper = psName.ToUpper Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Function GetLicenseBinding(psName As String) As LicenseBinding
        For Each olicenseBind As LicenseBinding In Me.moBindings
            If olicenseBind.Name.ToUpper = psName.ToUpper Then
                Return olicenseBind
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Stops at the first file whose Verifiy returns False; an empty list passes.
    ''' </summary>
    Public Function VerifyFileSignatures(psBasePath As String, poOwnerKey As VendorKey) As Boolean
        For Each oFile As FileSignature In moFileList
            If Not oFile.Verifiy(psBasePath, poOwnerKey) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Same loop as the overload above, but checks each file with a public key string.
    ''' </summary>
    Public Function VerifyFileSignatures(psBasePath As String, psPublicKey As String) As Boolean
        For Each oFile As FileSignature In moFileList
            If Not oFile.Verifiy(psBasePath, psPublicKey) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' All five checks always run, even after one fails, so every WMI query is made. Each check
    ''' passes when its binding is absent, so a license with no bindings passes on any machine.
    ''' </summary>
    Public Function CheckBindings() As Boolean
        CheckBindings = True

        If Not CheckWinUser() Then
            CheckBindings = False
        End If
        If Not CheckMAC() Then
            CheckBindings = False
        End If
        If Not CheckMachineName() Then
            CheckBindings = False
        End If
        If Not CheckDomain() Then
            CheckBindings = False
        End If
        If Not CheckHardDriveID() Then
            CheckBindings = False
        End If
    End Function
    Private Function CheckWinUser() As Boolean
        Dim usr As String
        CheckWinUser = False

        If LicenseBindingExists("WindowsUserName") Then
            ' The binding value is a comma-separated list compared in uppercase: "USER1,USER2"
            ' matches current user USER2. Entries are not trimmed, so "USER1, USER2" does not
            ' match USER2.
            Dim licusr As String = GetLicenseBinding("WindowsUserName").Value.ToUpper
            Dim lsplit As String() = licusr.Split({","c})
            usr = getCurrentWinUser()

            For Each cUsr As String In lsplit
                If usr = cUsr Then
                    Return True
                End If
            Next
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Keeps the part after the backslash of "DOMAIN\name" and uppercases it. A name without a
    ''' backslash gives IndexOf -1, so Substring(0) keeps the whole name.
    ''' </summary>
    Public Function getCurrentWinUser() As String
        Dim u As String = ""

        Dim wi As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim wp As WindowsPrincipal = New WindowsPrincipal(wi)
        Dim un As String = wp.Identity.Name
        u = un.Substring(un.IndexOf("\") + 1).ToUpper

        Return u
    End Function
    Private Function CheckMachineName() As Boolean
        Dim macn As String
        CheckMachineName = False

        If LicenseBindingExists("MachineName") Then
            ' Same list rule as CheckWinUser, compared against Environment.MachineName in
            ' uppercase.
            Dim licmacn As String = GetLicenseBinding("MachineName").Value.ToUpper
            Dim currmacn As String = System.Environment.MachineName.ToUpper
            Dim lsplit As String() = licmacn.Split({","c})

            For Each macnM As String In lsplit
                If currmacn = macnM Then
                    Return True
                End If
            Next
            Return False
        Else
            Return True
        End If
    End Function
    Private Function CheckDomain() As Boolean
        Dim dom As String
        CheckDomain = False

        If LicenseBindingExists("Domain") Then
            ' Same list rule, compared against Environment.UserDomainName in uppercase.
            Dim licdom As String = GetLicenseBinding("Domain").Value.ToUpper
            Dim currdom As String = System.Environment.UserDomainName.ToUpper
            Dim lsplit As String() = licdom.Split({","c})

            For Each domM As String In lsplit
                If currdom = domM Then
                    Return True
                End If
            Next
            Return False
        Else
            Return True
        End If
    End Function
    Private Function CheckMAC() As Boolean
        CheckMAC = False
        If LicenseBindingExists("MAC") Then
            CheckMAC = False
            Dim licmac As String = GetLicenseBinding("MAC").Value.ToUpper
            Dim lsplit As String() = licmac.Split({","c})

            ' Reads the MAC address of every network adapter configuration through WMI and skips
            ' entries without one.
            Dim oMC As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim colMO As ManagementObjectCollection = oMC.GetInstances()
            Dim macList As List(Of String) = New List(Of String)
            Dim pattern As String = "[^0-9,^A-F/i]"

            'Storing the collection of objects into a list of strings
            For Each mngObj As ManagementObject In colMO
                If Not mngObj("MacAddress") Is Nothing Then
                    ' The regex strips separators, so "00:1A:2B:3C:4D:5E" becomes "001A2B3C4D5E".
                    ' License entries pass through the same pattern before comparison, so either
                    ' notation matches.
                    macList.Add(Regex.Replace(mngObj("MacAddress").ToString(), pattern, "").ToUpper)
                End If
            Next

            ' Any machine MAC equal to any listed entry makes the result True.
            For Each mac As String In macList
                For Each macM As String In lsplit
                    If mac = Regex.Replace(macM, pattern, "") Then
                        CheckMAC = True
                        Exit For
                    End If
                    If CheckMAC Then Exit For
                Next
            Next
        Else : CheckMAC = True
        End If
    End Function
    Private Function CheckHardDriveID() As Boolean

        CheckHardDriveID = False

        If LicenseBindingExists("DriveSignature") Then
            CheckHardDriveID = False
            Dim licSig As String = GetLicenseBinding("DriveSignature").Value.ToUpper
            Dim lsplit As String() = licSig.Split({","c})

            ' Reads the serial number of every disk drive through WMI and skips drives without
            ' one.
            Dim oMC As ManagementClass = New ManagementClass("Win32_DiskDrive")
            Dim colMO As ManagementObjectCollection = oMC.GetInstances()
            Dim SerialList As List(Of String) = New List(Of String)

            'Storing the collection of objects into a list of strings
            For Each mngObj As ManagementObject In colMO
                If Not mngObj("Serialnumber") Is Nothing Then
                    SerialList.Add(mngObj("Serialnumber").ToString.ToUpper)
                End If
            Next

            For Each s As String In SerialList
                For Each SerialLic As String In lsplit
                    ' Both sides are uppercased and trimmed, so padding in WMI serials does not
                    ' prevent a match. The first match ends both loops.
                    If s.Trim = SerialLic.Trim Then
                        CheckHardDriveID = True
                        Exit For
                    End If
                Next
                If CheckHardDriveID Then Exit For
            Next

        Else : CheckHardDriveID = True
        End If
    End Function
    ''' <summary>
    ''' Order matters: the signature is checked first, then bindings, then file signatures,
    ''' returning False at the first failure, so files are verified only after the earlier checks
    ''' pass. If nothing fails, the result stays True.
    ''' </summary>
    Public Function CheckAll(poOwnerKey As VendorKey, psBasePath As String) As Boolean
        CheckAll = True

        If Not VerifySignature(poOwnerKey) Then
            Return False
        End If

        If Not CheckBindings() Then
            Return False
        End If

        If Not VerifyFileSignatures(psBasePath, poOwnerKey) Then
            Return False
        End If

    End Function
    ''' <summary>
    ''' Same sequence as the overload above, using a public key string instead of a VendorKey.
    ''' </summary>
    Public Function CheckAll(psPublicKey As String, psBasePath As String) As Boolean
        CheckAll = True

        If Not VerifySignature(psPublicKey) Then
            Return False
        End If

        If Not CheckBindings() Then
            Return False
        End If

        If Not VerifyFileSignatures(psBasePath, psPublicKey) Then
            Return False
        End If

    End Function
    Public Function ToXml(poVendorKey As VendorKey) As String
        Dim loSerializer As XmlSerilizationHandler(Of LicenseFile) = New XmlSerilizationHandler(Of LicenseFile)
        ' Records which vendor key signed the license and re-signs before serializing, so the XML
        ' always carries a signature of the current content. CreatedAt is left unchanged.
        moVendorKeyGuid = poVendorKey.Guid
        Me.msSignature = Me.CreateLicenseSignature(poVendorKey)
        Return loSerializer.SerializeToString(Me)

    End Function

    Public Sub Save(psFilename As String, poVendorKey As VendorKey)

        Dim loSerializer As XmlSerilizationHandler(Of LicenseFile) = New XmlSerilizationHandler(Of LicenseFile)
        moVendorKeyGuid = poVendorKey.Guid
        ' Unlike ToXml, Save resets CreatedAt. This does not invalidate the signature because
        ' CreatedAt is not in the signed text.
        moCreatedAt = DateTime.Now
        Me.msSignature = Me.CreateLicenseSignature(poVendorKey)
        loSerializer.SerializeToFile(psFilename, Me)

    End Sub

    ''' <summary>
    ''' No verification happens on load; callers must run CheckAll or VerifySignature on the result.
    ''' </summary>
    Public Shared Function Load(psFilename As String) As LicenseFile
        Dim loSerializer As XmlSerilizationHandler(Of LicenseFile) = New XmlSerilizationHandler(Of LicenseFile)
        Return loSerializer.LoadFromFile(psFilename)
    End Function

    Public Shared Function LoadFromXmlString(psXML As String) As LicenseFile
        Dim loSerializer As XmlSerilizationHandler(Of LicenseFile) = New XmlSerilizationHandler(Of LicenseFile)
        Return loSerializer.LoadFromString(psXML)
    End Function

    Private Function CreateLicenseSignature(poVendorKey As VendorKey) As String
        Return poVendorKey.CreateSignature(Me.GetSignatureContent)
    End Function

    ''' <summary>
    ''' The version-1 text is "name=value," for each key, then "Filename=a," for each file, then
    ''' "name=value," for each binding, in list order. Keys MaxUsers=5 and binding MAC=X give
    ''' "MaxUsers=5,MAC=X," with a trailing comma. Reordering any list changes the text and breaks
    ''' the signature.
    ''' </summary>
    Private Function GetSignatureContent() As String

        Dim lsContent As String = ""

        If Me.LicenseFileVersion = 0 Then
            lsContent = Me.MeToStringOld
        Else
            For Each o As LicenseKey In moKeyList
                If TypeOf (o) Is LicenseKeyDateTime Then
                    ' Date keys use an explicit pattern with second precision, so fractions of a
                    ' second are not part of the signed text.
                    lsContent = lsContent & o.Name & "=" & CType(o.Value, Date).ToString("dd.MM.yyyy HH:mm:ss") & ","
                Else
                    lsContent = lsContent & o.Name & "=" & o.Value.ToString & ","
                End If
            Next
            For Each o As FileSignature In moFileList
                lsContent = lsContent & o.Filename & "=" & o.a & ","
            Next
            For Each o As LicenseBinding In moBindings
                lsContent = lsContent & (o.Name & "=" & o.Value & ",")
            Next
        End If

        Return lsContent
    End Function

    ' LEGACE SINGATURE 
    ' do not change!!!!!!!!
    Private Function MeToStringOld() As String
        ' The version-0 text is the three lists, each XML-serialized, joined in order.
        Dim loXmlKeys As XmlSerilizationHandler(Of List(Of LicenseKey)) = New XmlSerilizationHandler(Of List(Of LicenseKey))
        Dim loXmlFiles As XmlSerilizationHandler(Of List(Of FileSignature)) = New XmlSerilizationHandler(Of List(Of FileSignature))
        Dim loXmlBinds As XmlSerilizationHandler(Of List(Of LicenseBinding)) = New XmlSerilizationHandler(Of List(Of LicenseBinding))

        Dim lsContent As String = ""

        lsContent = lsContent & loXmlKeys.SerializeToString(Me.moKeyList)
        lsContent = lsContent & loXmlFiles.SerializeToString(Me.moFileList)
        lsContent = lsContent & loXmlBinds.SerializeToString(Me.moBindings)
        ' Moves the xsi namespace declaration ahead of xsd, so the text matches regardless of
        ' which order the serializer emits them in.
        lsContent = Replace(lsContent, "xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""", "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema""")
        Return lsContent
    End Function

    ''' <summary>
    ''' Reads the first-start date through RegistryHandler. If none is stored yet, the current time
    ''' is written and returned, so the first call fixes the date for later calls.
    ''' </summary>
    Public Function GetFirstStartupDate() As DateTime
        Dim regHandle As RegistryHandler = New RegistryHandler
        Dim laVals = regHandle.GetFirstStartupDate()

        If laVals Is Nothing Then
            Dim FirstRunDateTime As DateTime = DateTime.Now
            regHandle.SetFirstStartupDate(FirstRunDateTime)
            Return FirstRunDateTime
        End If

        Return laVals
    End Function
End Class
