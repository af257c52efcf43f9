/*
 * Tests ItemStore: saving a store encrypted and signed with a vendor key, reading it back with the
 * public key, and refusing it when the key, the content or the file does not fit. NewStore gives
 * each test one data block holding one item, plus one identifier entry that points at that block.
 * GetItem finds the item through that entry by type and identifier. Store files go to fresh names
 * in the temp directory.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Serialization;
using dorlaVik;
using SignedStoreHandler;
using Xunit;

public class ItemStoreTests
{
    static VendorKey NewTestKey() => TestKeys.NewVendorKey<VendorKey>();

    static string NewStoreFile()
    {
        return Path.Combine(Path.GetTempPath(), "store_" + Guid.NewGuid().ToString("N") + ".dat");
    }

    static ItemStore NewStore()
    {
        var loStore = new ItemStore();
        loStore.AddDataBlock(DataBlockId.DORVITEC_PublicVendorKeys).AddItem("key-1", "value-1");
        // The identifier entry ties lic-1 of type AELicenses to the block just added; an entry
        // needs its block to exist already.
        loStore.AddIdentifierEntry(DataBlockType.AELicenses, "lic-1", "info", DataBlockId.DORVITEC_PublicVendorKeys);
        return loStore;
    }

    // StoreCipher is internal: the test reaches it to change the content under a valid encryption.
    static byte[] Cipher(string psMethod, params object[] paArgs)
    {
        // The cipher type is looked up by name in the ItemStore assembly and its public static
        // method is called by reflection, so a renamed type or method fails only at run time.
        Type loType = typeof(ItemStore).Assembly.GetType("SignedStoreHandler.StoreCipher");
        return (byte[])loType.GetMethod(psMethod, BindingFlags.Public | BindingFlags.Static).Invoke(null, paArgs);
    }

    [Theory]
    [InlineData(PayloadEncoding.Xml)]
    [InlineData(PayloadEncoding.Base64)]
    public void SaveEncrypted_ThenOpenEncrypted_GivesTheItemsBack(PayloadEncoding peEncoding)
    {
        VendorKey loKey = NewTestKey();
        string lsFile = NewStoreFile();
        ItemStore loStore = NewStore();
        loStore.PayloadEncoding = peEncoding;
        loStore.SaveEncrypted(lsFile, loKey, " test key ");
        // Between the two saves the item and the key name change; the reads below must see only
        // the second save's values, and no .tmp file may be left.
        loStore.GetDataBlock(DataBlockId.DORVITEC_PublicVendorKeys).GetItem("key-1").Value = "value-2";
        loStore.SaveEncrypted(lsFile, loKey, "test key");   // replaces the existing file

        ItemStore loRead = ItemStore.OpenEncrypted(lsFile, loKey.GetPublicKey());

        // The lookup runs from AELicenses and lic-1 to the keys block, then to its item key-1.
        Assert.Equal("value-2", loRead.GetItem(DataBlockType.AELicenses, "lic-1", "key-1").Value);
        Assert.Equal("test key", loRead.KeyName);
        Assert.Equal(peEncoding, loRead.PayloadEncoding);
        // PeekEncryptedSignatureInfo is given no public key and still returns the key name.
        Assert.Equal("test key", ItemStore.PeekEncryptedSignatureInfo(lsFile).KeyName);
        Assert.False(File.Exists(lsFile + ".tmp"));
    }

    [Fact]
    public void OpenEncrypted_RefusesOtherKey_ChangedContent_AndDamagedFile()
    {
        VendorKey loKey = NewTestKey();
        string lsFile = NewStoreFile();
        NewStore().SaveEncrypted(lsFile, loKey);

        // A different public key fails the signature check.
        Assert.Throws<SignatureVerificationException>(() => ItemStore.OpenEncrypted(lsFile, NewTestKey().GetPublicKey()));

        // Change a signed value and encrypt again: the signature no longer fits.
        string lsXml = Encoding.UTF8.GetString(Cipher("Decrypt", File.ReadAllBytes(lsFile)));
        byte[] laChanged = Encoding.UTF8.GetBytes(lsXml.Replace("value-1", "value-X"));
        // Guards that the replace really changed the text; otherwise the test would pass on
        // unchanged content.
        Assert.NotEqual(lsXml, lsXml.Replace("value-1", "value-X"));
        File.WriteAllBytes(lsFile, Cipher("Encrypt", laChanged, 0, laChanged.Length));
        var loEx = Assert.Throws<SignatureVerificationException>(() => ItemStore.OpenEncrypted(lsFile, loKey.GetPublicKey()));
        Assert.Contains("ungültig", loEx.Message);

        // A damaged file is refused before any signature check.
        byte[] laBytes = File.ReadAllBytes(lsFile);
        // Cutting five bytes off the end damages the file; TryOpenEncrypted then returns false, a
        // null store and an error text instead of throwing.
        Array.Resize(ref laBytes, laBytes.Length - 5);
        File.WriteAllBytes(lsFile, laBytes);
        Assert.False(ItemStore.TryOpenEncrypted(lsFile, loKey.GetPublicKey(), out ItemStore loStore, out string lsError));
        Assert.Null(loStore);
        Assert.Contains("beschädigt", lsError);
    }

    [Fact]
    public void RemoveDataBlock_DropsItsIdentifierEntries_AndEntriesNeedAnExistingBlock()
    {
        ItemStore loStore = NewStore();

        // This store has no StoreMeta block, so an entry pointing there is refused.
        Assert.Throws<ArgumentException>(() => loStore.AddIdentifierEntry(DataBlockType.AEFunctions, "f", "v", DataBlockId.StoreMeta));
        // Removing the block also removes the identifier entry pointing at it, so the lookup
        // through lic-1 finds nothing.
        Assert.True(loStore.RemoveDataBlock(DataBlockId.DORVITEC_PublicVendorKeys));
        Assert.False(loStore.ContainsIdentifier(DataBlockType.AELicenses, "lic-1"));
        Assert.Null(loStore.GetItem(DataBlockType.AELicenses, "lic-1", "key-1"));
    }
}
