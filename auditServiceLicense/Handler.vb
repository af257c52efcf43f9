Imports System.IO

''' <summary>
''' The service licence (*.asal) that ApplyNewServiceLicense checks before it puts a new licence file
''' beside the service. A licence file is issued and signed by the maker; this copy holds no means to
''' verify one, so no file passes: the handler refuses every licence file it is given.
''' </summary>
Public Class Handler

    Private ReadOnly msFQLicenseFile As String

    Public ReadOnly Property CreatedAt As Date
    Public ReadOnly Property BindingVendor As String = ""
    Public ReadOnly Property BindingVendorReplace As String = ""
    Public ReadOnly Property BindingCustomer As String = ""
    Public ReadOnly Property BindingCustomerReplace As String = ""

    ''' <summary>
    ''' Opens the licence file psLicenseFilename in psFolder. A file that cannot be verified is
    ''' refused here, so none of the checks below is reached with an unverified licence.
    ''' </summary>
    Public Sub New(psFolder As String, psLicenseFilename As String)
        msFQLicenseFile = Path.Combine(psFolder, psLicenseFilename)
        If Not File.Exists(msFQLicenseFile) Then
            Throw New FileNotFoundException(String.Format("ERR_Die Lizenzdatei '{0}' wurde nicht gefunden.", psLicenseFilename), msFQLicenseFile)
        End If
        Throw New Exception(String.Format("ERR_Die Lizenzdatei '{0}' kann nicht geprüft werden und wird nicht eingespielt.", psLicenseFilename))
    End Sub

    ''' <summary>
    ''' False (with the creation date of the licence in use in psError) when a newer licence is in
    ''' use. Only a verified licence gets here; there is none.
    ''' </summary>
    Public Function CheckLicenseCreateDate(ByRef psError As String) As Boolean
        psError = ""
        Return False
    End Function

    ''' <summary>
    ''' False (with the vendor of the licence in use in psError) when the licence in use was made by
    ''' another vendor than this one and psReplace does not name it.
    ''' </summary>
    Public Function CheckBinding_Vendor(ByRef psError As String, psReplace As String) As Boolean
        psError = ""
        Return False
    End Function

    ''' <summary>
    ''' False (with the customer of the licence in use in psError) when the licence in use was made
    ''' for another customer than this one and psReplace does not name it.
    ''' </summary>
    Public Function CheckBinding_Customer(ByRef psError As String, psReplace As String) As Boolean
        psError = ""
        Return False
    End Function

End Class
