using System;
using RenviVik.Helper;
using System.IO;
using System.Collections.Generic;
using dorlaVik;

namespace PritaNex 
{
    ///<summary>
    /// This class controls the branding-license-handling for the application.
    ///</summary> 
    ///<example> 
    /// This sample shows how to prepare an instance of the "BrandingLicenseHandler" class.
    ///<code>
    ///BrandingLicenseHandler oLicense = new BrandingLicenseHandler("c:\App.Branding.license");
    ///</code> 
    ///</example>
    public class BrandingLicenseHandler 
    {
        private readonly LicenseFile _moLicense;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="psLicenseFile">branding license file</param>
        public BrandingLicenseHandler(string psLicenseFile) {
            // All checks run in the constructor and any failure throws AppFrameException, so an
            // existing instance has passed every one.
            if (!File.Exists(psLicenseFile))
            {
                throw new AppFrameException("Branding license '" + psLicenseFile + "' not found!");
            }

            _moLicense = LicenseFile.Load(psLicenseFile);
            // The vendor key is looked up first because it supplies the public key for both
            // signature checks. An unknown GUID stops the checks before anything in the file is
            // examined.
            PublicVendorKeyRegistry.Entry oVendorKey = PublicVendorKeyRegistry.FindLicenseKey(Convert.ToString(_moLicense.VendorKeyGuid));
            if (oVendorKey == null)
            {
                throw new AppFrameException("Unbekannter Herstellerschlüssel (VendorKeyGuid '" + _moLicense.VendorKeyGuid.ToString() + "') in Lizenz '" + psLicenseFile + "'!");
            }

            // Check if the file isn't altered
            if (!_moLicense.VerifySignature(oVendorKey.PublicKey))
            {
                throw new AppFrameException("Invalid branding license file '" + psLicenseFile + "'!");
            }

            // Verify files and their signatures
            if (!_moLicense.VerifyFileSignatures(Handler.ApplicationStartupDir + @"\", oVendorKey.PublicKey))
            {
                throw new AppFrameException("Invalid branding signature in '" + psLicenseFile + "'!");
            }

            // To be sure this license is not for Licensing Client API
            if (!_moLicense.LicenseKeyExists("License.Scope"))
            {
                throw new AppFrameException("Invalid license!");
            }
            if (Convert.ToString(_moLicense.GetLicenseKey("License.Scope").Value) != "Branding")
            {
                throw new AppFrameException("Invalid license scope!");
            }

            if (!_moLicense.CheckBindings())
            {
                // get the bindings combined in a string for exception message
                List<string> oBindingings = new List<string>();
                foreach (LicenseBinding oBindingItem in _moLicense.LicenseBindings)
                {
                    // The message lists every binding in the licence, not only the failing ones.
                    oBindingings.Add(oBindingItem.Name + "=" + Convert.ToString(oBindingItem.Value));
                }
                throw new AppFrameException("Invalid bindings (" + string.Join(", ", oBindingings.ToArray()) + ") in file '" + psLicenseFile + "'");
            }
        }

        /// <summary>
        /// Returns DefaultValue both when the binding is missing and when its lookup gives null.
        /// </summary>
        private object GetBinding(string psName, object DefaultValue)
        {
            object oBinding;
            if (_moLicense.LicenseBindingExists(psName))
            {
                object @value = _moLicense.GetLicenseBinding(psName);
                if (@value != null)
                {
                    oBinding = ((LicenseBinding)@value).Value;
                }
                else
                {
                    oBinding = DefaultValue;
                }
            }
            else
            {
                oBinding = DefaultValue;
            }

            return oBinding;
        }

        /// <summary>
        /// Herstellerbindung
        /// </summary>
        public string VendorBinding()
        {
            // Returns "-" when the licence has no Company binding.
            return Convert.ToString(this.GetBinding("Company", "-"));
        }

    }
}
