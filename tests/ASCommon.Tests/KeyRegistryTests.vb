Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports ASCommon.Helper
Imports dorlaVik
Imports SignedStoreHandler
Imports Xunit

''' <summary>
''' Checks that PublicVendorKeyRegistry refuses a key list that is missing or signed by a key other
''' than the master.
''' </summary>
Public Class KeyRegistryTests

    ''' <summary>
    ''' Each call makes a fresh key, so two calls never share a key pair.
    ''' </summary>
    Private Shared Function NewTestKey() As VendorKey
        Return NewVendorKey(Of VendorKey)()
    End Function

    <Fact>
    Public Sub WithoutKeyListBesideTheAssembly_LoadingIsRefused()
        Dim lsMaster = NewTestKey().GetPublicKey()
        ' No key list file lies beside the test assembly, so the registry has a master key but
        ' nothing to load.
        PublicVendorKeyRegistry.Initialize(lsMaster)

        Dim loEx = Assert.Throws(Of InvalidOperationException)(Sub() PublicVendorKeyRegistry.EnsureLoaded())
        Assert.Contains(PublicVendorKeyRegistry.KeysFileName & "' wurde nicht gefunden", loEx.Message)
        ' Queries before a successful load throw rather than return False.
        Assert.Throws(Of InvalidOperationException)(Function() PublicVendorKeyRegistry.IsAllowedForVerify(lsMaster))
    End Sub

    <Fact>
    Public Sub KeyListNotSignedByTheMaster_IsRefused()
        Dim loSigner = NewTestKey()
        Dim lsGuid = Guid.NewGuid().ToString("D")
        Dim loStore As New ItemStore
        loStore.AddDataBlock(DataBlockId.DORVITEC_PublicVendorKeys).AddItem(lsGuid,
            "<VendorKey Status=""Active"" Type=""DORVITEC"" Guid=""" & lsGuid & """ Name=""Test"">" & loSigner.GetPublicKey() & "</VendorKey>")
        loStore.AddDataBlock(DataBlockId.DORVITEC_PublicVendorKeyInfos).AddItem(PublicVendorKeyRegistry.InfoVersion, "1")
        Dim lsFile = Path.Combine(Path.GetTempPath(), "keys_" & Guid.NewGuid().ToString("N") & ".dll")
        ' The list is signed with loSigner. The master given to ReadKeyList below is another fresh
        ' key, so the signature cannot match.
        loStore.SaveEncrypted(lsFile, loSigner)

        Dim loEx = Assert.Throws(Of InvalidOperationException)(Function() PublicVendorKeyRegistry.ReadKeyList(lsFile, NewTestKey().GetPublicKey()))
        Assert.StartsWith("Ungültige Herstellerschlüssel-Liste", loEx.Message)
        ' The signature failure is wrapped: the outer exception carries the message, the inner one
        ' the cause.
        Assert.IsType(Of SignatureVerificationException)(loEx.InnerException)
    End Sub

End Class
