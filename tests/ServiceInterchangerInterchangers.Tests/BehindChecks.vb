Imports System.IO
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Security.Cryptography
Imports ValbeTo.Helper

''' <summary>
''' The state the vendor-key check leaves once it is passed, set up by the tests only: the
''' vendor-key list loaded, and empty, so no vendor key is known to it. Containers are loaded and
''' saved by the service only behind that check. No key or key list is made.
''' </summary>
Friend Module BehindChecks

    Public Sub VendorKeyListLoaded()
        Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
        Dim oType As Type = GetType(PublicVendorKeyRegistry)
        Dim oListType As Type = GetType(PublicVendorKeyRegistry.KeyList)
        Dim oList As Object = oListType.GetConstructors(BindingFlags.NonPublic Or BindingFlags.Instance)(0).Invoke(
            {New PublicVendorKeyRegistry.Entry() {}, New PublicVendorKeyRegistry.KeyListInfo With {.Version = 1}, PublicVendorKeyRegistry.DefaultKeysFilePath, Nothing})
        Dim oFactory As [Delegate] = Expression.Lambda(GetType(Func(Of )).MakeGenericType(oListType), Expression.Constant(oList, oListType)).Compile()
        Dim oRsa As New RSACryptoServiceProvider
        oRsa.FromXmlString(TorroBex.DLLCustomPart.AuditSuiteApplicationMasterKey)
        oType.GetField("_moMasterParams", Flags).SetValue(Nothing, oRsa.ExportParameters(False))
        oType.GetField("_msKeysFile", Flags).SetValue(Nothing, Path.GetFullPath(PublicVendorKeyRegistry.DefaultKeysFilePath))
        oType.GetField("_moKeyList", Flags).SetValue(Nothing, Activator.CreateInstance(GetType(Lazy(Of )).MakeGenericType(oListType), oFactory))
    End Sub

End Module
