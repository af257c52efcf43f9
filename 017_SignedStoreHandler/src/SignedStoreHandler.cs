/*
 * Declares three int-backed enumerations for data block identifiers, block types and payload
 * encodings, with no logic of their own.
 */
using System.Security.Cryptography;
using System.Xml;

namespace SignedStoreHandler {
    public enum DataBlockId : int {
        /// <summary>
        /// Later members take consecutive values from zero, so StoreMeta is 7; inserting a member
        /// renumbers those after it.
        /// </summary>
        HFPv1_AELegacyFunctionSignatures = 0,
        HFPv1_LegacyLicenseSignatures,
        HFPv1_OALegacyAppSignatures,
        DORVITEC_PublicVendorKeys,
        DORVITEC_PublicVendorKeyInfos,
        DORVITEC_OAVendorKeys,
        DORVITEC_OAVendorKeyInfos,
        StoreMeta,
    }

    public enum DataBlockType : int {
        AEFunctions,
        AELicenses,
        OAApps,
    }

    public enum PayloadEncoding : int {
        Xml,
        Base64,
    }
}
