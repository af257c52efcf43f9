Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports dorlaVik
Imports Xunit

''' <summary>
''' Tests of signing, saving, loading and checking license files, using vendor keys made by
''' NewVendorKey.
''' </summary>
Public Class LicenseFileTests

    Private Shared Function NewTestKey() As VendorKey
        ' Each call creates a new RSA pair, so two keys never verify each other's signatures, as
        ' the other-key check relies on.
        Return NewVendorKey(Of VendorKey)()
    End Function

    Private Shared Function NewTempDir() As String
        ' A unique directory per test keeps the signed files of different tests apart.
        Dim lsDir = Path.Combine(Path.GetTempPath(), "dorlaVikTests_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(lsDir)
        Return lsDir
    End Function

    Private Shared Function NewLicense() As LicenseFile
        Dim loLic = LicenseFile.CreateNew()
        loLic.LicenseKeys.Add(New LicenseKey With {.Name = "License.Scope", .Value = "Test"})
        ' ExpiryDate is a typed date key and is covered by the signature like the scope key.
        loLic.LicenseKeys.Add(New LicenseKeyDateTime With {.Name = "License.ExpiryDate", .Value = New Date(2030, 1, 31, 12, 0, 0)})
        Return loLic
    End Function

    <Fact>
    Public Sub SignedLicenseWithFileSignature_Verifies_AndAChangedFileIsRefused()
        Dim lsDir = NewTempDir()
        Dim lsFile = Path.Combine(lsDir, "app.bin")
        File.WriteAllBytes(lsFile, {1, 2, 3, 4})
        Dim loKey = NewTestKey()
        Dim lsPublic = loKey.GetPublicKey()

        Dim loLic = NewLicense()
        ' The signature is made relative to lsDir, which is why the loaded file name is just
        ' "app.bin".
        loLic.FileSignatures.Add(New FileSignatureFactory(lsDir, loKey).CreateFileSignature(lsFile))
        loLic.Save(Path.Combine(lsDir, "test.lic"), loKey)

        Dim loLoaded = LicenseFile.Load(Path.Combine(lsDir, "test.lic"))
        Assert.Equal("app.bin", loLoaded.FileSignatures(0).Filename)
        ' CheckAll accepts either the public key string or the VendorKey itself.
        Assert.True(loLoaded.CheckAll(lsPublic, lsDir))
        Assert.True(loLoaded.CheckAll(loKey, lsDir))
        ' The key is looked up in lower case, so the name lookup ignores case.
        Assert.Equal("Test", loLoaded.GetLicenseKey("license.scope").Value)

        ' Appending one byte changes the file, so its stored signature no longer matches.
        File.AppendAllText(lsFile, "x")
        Assert.False(loLoaded.VerifyFileSignatures(lsDir, lsPublic))
        Assert.False(loLoaded.CheckAll(loKey, lsDir))

        File.Delete(lsFile)
        ' A missing file also fails verification instead of being skipped.
        Assert.False(loLoaded.VerifyFileSignatures(lsDir, lsPublic))
    End Sub

    <Fact>
    Public Sub ChangedLicenseValueOrOtherKey_IsRefused()
        Dim loKey = NewTestKey()
        ' The XML is signed once, and each LoadFromXmlString below parses its own copy, so the
        ' change to loChanged does not affect the other checks.
        Dim lsXml = NewLicense().ToXml(loKey)

        Assert.True(LicenseFile.LoadFromXmlString(lsXml).VerifySignature(loKey.GetPublicKey()))
        Assert.False(LicenseFile.LoadFromXmlString(lsXml).VerifySignature(NewTestKey().GetPublicKey()))

        Dim loChanged = LicenseFile.LoadFromXmlString(lsXml)
        ' Changing a signed value after loading makes the signature fail against the same key.
        loChanged.GetLicenseKey("License.ExpiryDate").Value = New Date(2099, 1, 31, 12, 0, 0)
        Assert.False(loChanged.VerifySignature(loKey.GetPublicKey()))
    End Sub

    <Fact>
    Public Sub BindingToAnotherMachine_IsRefused()
        Dim loLic = NewLicense()
        ' The binding value is a comma-separated list of machine names, and none of them is this
        ' machine.
        loLic.LicenseBindings.Add(New LicenseBinding With {.Name = "MachineName", .Value = "NO-SUCH-HOST,OTHER-HOST"})
        Assert.False(loLic.CheckBindings())

        ' Adding this machine's name in lower case makes the binding pass, and "machinename" finds
        ' the binding regardless of case.
        loLic.GetLicenseBinding("machinename").Value = "NO-SUCH-HOST," & Environment.MachineName.ToLower()
        Assert.True(loLic.CheckBindings())
    End Sub

    <Fact>
    Public Sub CreatingAVendorKey_WithAWrongPassword_IsRefused()
        ' Assert.Throws matches the exact type, so the call must throw Exception itself, not a
        ' subclass.
        Assert.Throws(Of Exception)(Function() VendorKey.CreateNew(New OwnerKeyInfo With {.Company = "Test"}, "wrong"))
    End Sub

End Class
