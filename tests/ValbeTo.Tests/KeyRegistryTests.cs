/*
 * Tests the registry with test-made keys. A missing key-list file is refused, and the registry
 * stays refused afterwards. A key list not signed by the master key is rejected. The second test
 * builds the list store by hand: one entry item keyed by its GUID in the keys block and a version
 * item in the infos block.
 */
using System;
using System.IO;
using System.Security;
using System.Security.Cryptography;
using System.Xml.Serialization;
using dorlaVik;
using SignedStoreHandler;
using ValbeTo.Helper;
using Xunit;

public class KeyRegistryTests
{
    static VendorKey NewTestKey() => TestKeys.NewVendorKey<VendorKey>();

    [Fact]
    public void WithoutKeyListBesideTheAssembly_LoadingIsRefused_AndStaysRefused()
    {
        string lsMaster = NewTestKey().GetPublicKey();
        PublicVendorKeyRegistry.Initialize(lsMaster);

        var loEx = Assert.Throws<InvalidOperationException>(() => PublicVendorKeyRegistry.EnsureLoaded());
        Assert.Contains(PublicVendorKeyRegistry.KeysFileName + "' wurde nicht gefunden", loEx.Message);
        // After the failed load, the signing check and legacy unlocking throw too, and legacy
        // signing stays locked.
        Assert.Throws<InvalidOperationException>(() => PublicVendorKeyRegistry.IsAllowedForSigning(lsMaster, true));
        Assert.Throws<InvalidOperationException>(() => PublicVendorKeyRegistry.TryUnlockLegacySigning("any"));
        Assert.False(PublicVendorKeyRegistry.IsLegacySigningUnlocked);
        // A second Initialize with a different master key is refused.
        Assert.Throws<InvalidOperationException>(() => PublicVendorKeyRegistry.Initialize(NewTestKey().GetPublicKey()));
    }

    [Fact]
    public void KeyListNotSignedByTheMaster_IsRefused()
    {
        VendorKey loSigner = NewTestKey();
        string lsGuid = Guid.NewGuid().ToString("D");
        var loStore = new ItemStore();
        // The item holds the VendorKey XML, with status, type, GUID and name attributes and the
        // public key as content, under its GUID as item key.
        loStore.AddDataBlock(DataBlockId.DORVITEC_PublicVendorKeys).AddItem(lsGuid,
            "<VendorKey Status=\"Active\" Type=\"DORVITEC\" Guid=\"" + lsGuid + "\" Name=\"Test\">" + loSigner.GetPublicKey() + "</VendorKey>");
        loStore.AddDataBlock(DataBlockId.DORVITEC_PublicVendorKeyInfos).AddItem(PublicVendorKeyRegistry.InfoVersion, "1");
        string lsFile = Path.Combine(Path.GetTempPath(), "keys_" + Guid.NewGuid().ToString("N") + ".dll");
        loStore.SaveEncrypted(lsFile, loSigner);

        // Read with yet another fresh key as master, so loSigner's signature does not match.
        var loEx = Assert.Throws<InvalidOperationException>(() => PublicVendorKeyRegistry.ReadKeyList(lsFile, NewTestKey().GetPublicKey()));
        Assert.StartsWith("Ungültige Herstellerschlüssel-Liste", loEx.Message);
        Assert.IsType<SignatureVerificationException>(loEx.InnerException);
    }
}
