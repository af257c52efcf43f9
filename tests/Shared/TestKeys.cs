using System.IO;
using System.Security;
using System.Security.Cryptography;
using System.Xml.Serialization;

/// <summary>
/// A vendor key the test makes itself (its own RSA pair in the key's XML form); no product key.
/// T is the vendor key type of the library under test.
/// </summary>
internal static class TestKeys
{
    public static T NewVendorKey<T>()
    {
        using (var loRsa = new RSACryptoServiceProvider(1024))
        {
            string lsXml = "<VendorKey><PK>" + SecurityElement.Escape(loRsa.ToXmlString(true)) + "</PK></VendorKey>";
            return (T)new XmlSerializer(typeof(T)).Deserialize(new StringReader(lsXml));
        }
    }
}
