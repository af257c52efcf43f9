/*
 * Tests the public vendor key registry. Loading needs a key-list file beside the assembly, that
 * file must be signed with the master key, and its entries must pass the list rules. Every key
 * comes fresh from TestKeys, so no shipped key is used. Initialize sets the master key before
 * EnsureLoaded or FindLicenseKey are tried. ReadKeyList and ValidateKeyList are called directly,
 * so reading and rule checks are tested apart from that setup.
 */
using System;
using System.IO;
using System.Security;
using System.Security.Cryptography;
using System.Xml.Serialization;
using dorlaVik;
using RenviVik.Helper;
using SignedStoreHandler;
using Xunit;
using static RenviVik.Helper.PublicVendorKeyRegistry;

public class KeyRegistryTests
{
    static VendorKey NewTestKey() => TestKeys.NewVendorKey<VendorKey>();

    /// <summary>
    /// Each entry gets a fresh GUID in the hyphenated D form, so no two entries built here share
    /// one.
    /// </summary>
    static Entry NewEntry(KeyStatus peStatus, VendorType peType, string psName, string psPublicKey)
    {
        return new Entry(peStatus, peType, psName, Guid.NewGuid().ToString("D"), psPublicKey);
    }

    [Fact]
    public void WithoutKeyListBesideTheAssembly_LoadingIsRefused()
    {
        string lsMaster = NewTestKey().GetPublicKey();
        PublicVendorKeyRegistry.Initialize(lsMaster);

        // No key file lies beside the test assembly, so EnsureLoaded throws with a message naming
        // KeysFileName, and FindLicenseKey throws after it; IsMasterKey still answers true for the
        // key given to Initialize.
        var loEx = Assert.Throws<InvalidOperationException>(() => PublicVendorKeyRegistry.EnsureLoaded());
        Assert.Contains(KeysFileName + "' wurde nicht gefunden", loEx.Message);
        Assert.Throws<InvalidOperationException>(() => PublicVendorKeyRegistry.FindLicenseKey(Guid.NewGuid().ToString()));
        Assert.True(PublicVendorKeyRegistry.IsMasterKey(lsMaster));
    }

    [Fact]
    public void KeyListSignedWithAKeyThatIsNotTheMaster_IsRefused()
    {
        VendorKey loMaster = NewTestKey();
        VendorKey loSigner = NewTestKey();
        // The list is built for the master key but encrypted and signed with a second key, so
        // reading it with the master's public key must fail.
        ItemStore loStore = BuildKeyList(new[] { NewEntry(KeyStatus.Active, VendorType.DORVITEC, "Signer", loSigner.GetPublicKey()) },
                                         new KeyListInfo { Version = 1 }, loMaster.GetPublicKey());
        string lsFile = Path.Combine(Path.GetTempPath(), "keys_" + Guid.NewGuid().ToString("N") + ".dll");
        loStore.SaveEncrypted(lsFile, loSigner);

        // ReadKeyList wraps the SignatureVerificationException in an InvalidOperationException,
        // checked here by message start and inner type.
        var loEx = Assert.Throws<InvalidOperationException>(() => ReadKeyList(lsFile, loMaster.GetPublicKey()));
        Assert.StartsWith("Ungültige Herstellerschlüssel-Liste", loEx.Message);
        Assert.IsType<SignatureVerificationException>(loEx.InnerException);
    }

    [Fact]
    public void KeyListRules_RefuseTheMasterAsEntry_DuplicatesAndNoSingleActiveDorvitecKey()
    {
        string lsMaster = NewTestKey().GetPublicKey();
        string lsKeyA = NewTestKey().GetPublicKey();
        string lsKeyB = NewTestKey().GetPublicKey();

        // Rule cases in turn: the master key listed as an entry is a misconfiguration; a list
        // whose only entry is Legacy has no Active entry of that type ('keiner'); two Active
        // entries of that type are refused and named in the message ('A, B').
        var loEx = Assert.Throws<InvalidOperationException>(() => ValidateKeyList(new[] { NewEntry(KeyStatus.Active, VendorType.DORVITEC, "M", lsMaster) }, lsMaster));
        Assert.StartsWith("Fehlkonfiguration", loEx.Message);
        loEx = Assert.Throws<InvalidOperationException>(() => ValidateKeyList(new[] { NewEntry(KeyStatus.Legacy, VendorType.DORVITEC, "A", lsKeyA) }, lsMaster));
        Assert.Contains("gefunden: keiner", loEx.Message);
        loEx = Assert.Throws<InvalidOperationException>(() => ValidateKeyList(new[] { NewEntry(KeyStatus.Active, VendorType.DORVITEC, "A", lsKeyA),
                                                                                       NewEntry(KeyStatus.Active, VendorType.DORVITEC, "B", lsKeyB) }, lsMaster));
        Assert.Contains("gefunden: A, B", loEx.Message);
        // The second entry differs from the first by its status, its type, its key and the case of
        // its name, and the list is still refused as holding a duplicate.
        loEx = Assert.Throws<InvalidOperationException>(() => ValidateKeyList(new[] { NewEntry(KeyStatus.Active, VendorType.DORVITEC, "A", lsKeyA),
                                                                                       NewEntry(KeyStatus.Legacy, VendorType.Customer, "a", lsKeyB) }, lsMaster));
        Assert.Contains("doppelt", loEx.Message);
        // This entry text has a lowercase status, no Guid attribute and no key content;
        // ParseStoreValue refuses it with an exception.
        Assert.Throws<InvalidOperationException>(() => ParseStoreValue("<VendorKey Status=\"active\" Type=\"DORVITEC\" Name=\"A\" />"));
    }
}
