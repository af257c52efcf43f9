''' <summary>
''' Keeps one AES-encrypted string, the first startup date, as a single value in a fixed subkey
''' under HKEY_CURRENT_USER. Writes go through SetStringValue, which encrypts the text and passes it
''' to SetRegValue; reads check RegKeyExist, then GetValue, then decrypt. Registry and decryption
''' failures surface as generic exceptions with fixed messages.
''' </summary>
Friend Class RegistryHandler

#Region " Variables "

    Private Const MS_P As String = "<REGISTRY-ENCRYPTION-PASSWORD>"
    Private Const MS_Key As String = "2EBC6CF2-0D6B-4CA0-9C67-E05A75EC6D7C"
    Private Const MS_RegPath As String = "Software\VB and VBA Program Settings\c4d59116-2dz45-419d-b4e3-734a17da5f1c\"

    Private moHash As New HashHandler

#End Region

#Region " Private "

    ''' <summary>
    ''' psKey is not consulted; the Base64 SHA-256 goes to the same MS_Key value that holds the
    ''' date.
    ''' </summary>
    Private Sub SetHashValue(ByVal psKey As String, ByVal psValue As String)
        Dim sCRC As String = moHash.Sha256FromStringAsString(psValue)

        SetStringValue(sCRC)
    End Sub

    Private Sub SetStringValue(ByVal psValue As String)
        Dim sEnc As String = CryptoHandler.EncryptAES(psValue, MS_P)
        SetRegValue(MS_Key, sEnc)
    End Sub

#End Region

    Public Sub SetFirstStartupDate(ByVal poDate As DateTime)
        ' DateTime.ToString uses the current culture, so the stored text depends on it.
        SetStringValue(poDate.ToString)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the value is absent; a read or decryption failure becomes the "Registry
    ''' has been changed" exception.
    ''' </summary>
    Public Function GetFirstStartupDate() As String
        Try
            If RegKeyExist(MS_RegPath, MS_Key) Then
                Return CryptoHandler.DecryptAES(GetValue(MS_Key), MS_P)
            End If
        Catch ex As Exception
            Throw New Exception("Error: Registry has been changed!")
        End Try

    End Function

#Region " Registry API "

    Private Sub SetRegValue(ByVal psKey As String, ByVal psValue As String)
        Dim objRegKey As Microsoft.Win32.RegistryKey = Nothing
        Try

            ' Deleting and recreating the subkey leaves MS_Key as its only value; DeleteSubKey
            ' throws if the subkey has child keys, which surfaces as the write error.
            If DirExists(MS_RegPath) Then
                Microsoft.Win32.Registry.CurrentUser.DeleteSubKey(MS_RegPath)
            End If

            objRegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(MS_RegPath)

            objRegKey.SetValue(psKey, psValue)
        Catch ex As Exception
            Throw New Exception("Error: Could not write to Registry")
        Finally
            objRegKey.Close()
        End Try

    End Sub

    Private Function GetValue(ByVal psKey As String) As String
        ' OpenSubKey returns Nothing for a missing subkey, so callers check RegKeyExist first.
        Dim objRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(MS_RegPath)

        GetValue = objRegKey.GetValue(psKey, Nothing)
        objRegKey.Close()
    End Function

    Public Function DirExists(ByVal psDir As String) As Boolean
        Dim objRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(psDir)

        If objRegKey IsNot Nothing Then
            objRegKey.Close()
            Return True
        End If

        Return False
    End Function

    Private Function RegKeyExist(ByVal psDir As String, ByVal psName As String) As Boolean
        If DirExists(psDir) = False Then Return False
        Dim objRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(psDir)
        Dim objValue As Object = objRegKey.GetValue(psName)
        objRegKey.Close()

        If objValue Is Nothing Then Return False

        Return True
    End Function

    Private Function KeyExists(ByVal psKey As String) As Boolean
        Return RegKeyExist(MS_RegPath, psKey)
    End Function
#End Region
End Class
