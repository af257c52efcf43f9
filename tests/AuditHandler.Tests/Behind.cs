using System;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Collections.Generic;
using System.IO;
using dorlaVik;
using TorroBex;
using ValbeTo.Helper;

/// <summary>
/// The state the product's checks leave once they are passed, set up by the tests only: the vendor-key
/// list loaded, naming one key, the test's own VendorKey (a customer's key), and the editor's
/// application and branding licences loaded with their company binding. No product key, key list
/// or licence file is made.
/// </summary>
internal static class Behind
{
    /// <summary>
    /// The test's own vendor key, which the loaded key list names: templates signed with it pass the
    /// signature check.
    /// </summary>
    public static readonly VendorKey VendorKey = TestKeys.NewVendorKey<VendorKey>();
    private static readonly object _Lock = new object();
    private static bool _Done;

    public static void ChecksPassed()
    {
        lock (_Lock)
        {
            if (_Done) return;
            Type loType = typeof(PublicVendorKeyRegistry);
            Type loListType = loType.GetNestedType("KeyList");
            object loList = loListType.GetConstructors(BindingFlags.NonPublic | BindingFlags.Instance)[0]
                .Invoke(new object[] { new[] { new PublicVendorKeyRegistry.Entry(PublicVendorKeyRegistry.KeyStatus.Active, PublicVendorKeyRegistry.VendorType.Customer,
                    "Prüfschlüssel", Guid.NewGuid().ToString(), VendorKey.GetPublicKey()) }, new PublicVendorKeyRegistry.KeyListInfo { Version = 1 }, PublicVendorKeyRegistry.DefaultKeysFilePath, null });
            Delegate loFactory = Expression.Lambda(typeof(Func<>).MakeGenericType(loListType), Expression.Constant(loList, loListType)).Compile();
            var loRsa = new RSACryptoServiceProvider();
            loRsa.FromXmlString(DLLCustomPart.AuditSuiteApplicationMasterKey);
            loType.GetField("_moMasterParams", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, loRsa.ExportParameters(false));
            loType.GetField("_msKeysFile", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, Path.GetFullPath(PublicVendorKeyRegistry.DefaultKeysFilePath));
            loType.GetField("_moKeyList", BindingFlags.NonPublic | BindingFlags.Static)
                .SetValue(null, Activator.CreateInstance(typeof(Lazy<>).MakeGenericType(loListType), loFactory));

            Handler.BrandingLicense = Loaded<BrandingLicenseHandler>();
            Handler.ApplicationLicense = Loaded<ApplicationLicenseHandler>();
            _Done = true;
        }
    }

    private static T Loaded<T>()
    {
        object loHandler = FormatterServices.GetUninitializedObject(typeof(T));
        var loLicense = LicenseFile.CreateNew();
        loLicense.LicenseBindings = new List<LicenseBinding> { new LicenseBinding { Name = "Company", Value = "Prüfgesellschaft" } };
        typeof(T).GetField("_moLicense", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(loHandler, loLicense);
        return (T)loHandler;
    }
}
