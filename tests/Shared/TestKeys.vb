Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml.Serialization

''' <summary>
''' A vendor key the test makes itself (its own RSA pair in the key's XML form); no product key.
''' T is the vendor key type of the library under test.
''' </summary>
Friend Module TestKeys
    Public Function NewVendorKey(Of T)() As T
        Using loRsa As New RSACryptoServiceProvider(1024)
            Dim lsXml = "<VendorKey><PK>" & SecurityElement.Escape(loRsa.ToXmlString(True)) & "</PK></VendorKey>"
            Return CType(New XmlSerializer(GetType(T)).Deserialize(New StringReader(lsXml)), T)
        End Using
    End Function
End Module
