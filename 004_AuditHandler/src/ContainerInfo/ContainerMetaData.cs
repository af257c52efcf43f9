using System.IO.Compression;
using System.Linq;
using ValbeTo;

namespace AuditHandler.ContainerInfo
{
    /// <summary>
    /// Version, vendor and last install-check state of one container.
    /// </summary>
    public sealed class ContainerMetaData
    {
        double _StructureVersion = 1;                                      //Data structure version of userte (X.Y)
        string _EditorVersion = "1.4";                                     //Editor version of editor saving the file (X.Y.Build)
        int _UIControlVersion = 1;

        int _CVR = 0;                                                      //Vendor company

        string _VendorPublicKey;                                           //Public key of company for signature check
        string _SignatureTemplateVendorBinding = null;                     //Template Guid is required for binding the .audit to a signature template at Vendor

        bool _LastIsInstallableState = false;
        AuditHandler.Results.SyncResult _LastSyncResult = null;            //Results from FIRST Check of the signature files from engine (if AuditHandler receives the check response first: Contain action in case of error or warning)
        string _LasIstInstallableStateMessage;
        public int CVR
        {
            get
            {
                return _CVR;
            }
            set            //Save...will create a new file then
            {
                _CVR = value;
            }
        }

        public double StructureVersion
        {
            get
            {
                return _StructureVersion;
            }
            set         //Save...will create a new file then
            {
                _StructureVersion = value;
            }
        }

        public string EditorVersion
        {
            get
            {
                return _EditorVersion;
            }
            set
            {
                _EditorVersion = value;
            }
        }

        public int UIControlVersion
        {
            get
            {
                return _UIControlVersion;
            }
            set
            {
                _UIControlVersion = value;
            }
        }


        private int[] GetVersionParts(string psVersion)   //Returns formatted version string-array for comparsion
        {
            // Text after the first space is dropped, e.g. "1.4.12 beta" gives the parts 1, 4 and
            // 12.
            string[] VersionStringArray = psVersion.Split(' ')[0].Split('.');
            int[] VersionIntArray = new int[VersionStringArray.Length];

            for (var i = 0; i <= VersionStringArray.Length - 1; i++)   //Get version Int Array
            {
                // int.Parse throws on a non-numeric part; negative parts become 0.
                if (int.Parse(VersionStringArray[i].Trim()) > 0)
                {
                    VersionIntArray[i] = System.Convert.ToInt32(VersionStringArray[i]);
                }
                else
                {
                    VersionIntArray[i] = 0;
                }
            }
            return VersionIntArray;
        }

        /// <summary>
        /// True if psEditorVersion is equal to or newer than the stored editor version, compared
        /// part by part from the left.
        /// </summary>
        public bool CheckEditorVersion(string psEditorVersion, bool pbIncludingBuildNumber)
        {
            int[] VersionIntArray = GetVersionParts(_EditorVersion);
            int[] CheckIntArray = GetVersionParts(psEditorVersion);

            for (var i = 0; i <= VersionIntArray.Length - 1; i++)   //Get version Int Array
            {
                // Without the build number, only the first two parts are compared, e.g. "1.4.9"
                // against "1.4.2" is true at the third part.
                if (!pbIncludingBuildNumber && i > 1)              //Build number is not in compare...
                {
                    return true;
                }
                if (CheckIntArray.Length > i)
                {
                    if (CheckIntArray[i] > VersionIntArray[i])
                    {
                        return true;
                    }
                    else if (CheckIntArray[i] < VersionIntArray[i])
                    {
                        return false;
                    }
                }
                else       //Provided int array is smaller
                {
                    // A checked version with fewer parts is treated as older, e.g. "1" against
                    // "1.4" is false.
                    return false;                //If the part of the checked array is not available, this can not be a new version...
                }
            }
            // Extra parts in the checked version beyond the stored ones are ignored, e.g. "1.4.3"
            // against "1.4" is true.
            return true;     //No difference found.
        }

        public string VendorPublicKey
        {
            get
            {
                return _VendorPublicKey;
            }
            set
            {
                _VendorPublicKey = value;
            }
        }

        public string SignatureTemplateVendorBinding
        {
            get
            {
                return _SignatureTemplateVendorBinding;
            }
            set
            {
                _SignatureTemplateVendorBinding = value;
            }
        }

        public bool LastIsInstallableState
        {
            get
            {
                return _LastIsInstallableState;
            }
            set
            {
                _LastIsInstallableState = value;
            }
        }

        public Results.SyncResult LastSyncResult
        {
            get
            {
                return _LastSyncResult;
            }
            set
            {
                _LastSyncResult = value;
            }
        }

        public string LastIsInstallableStateMessage
        {
            get
            {
                return _LasIstInstallableStateMessage;
            }
            set
            {
                _LasIstInstallableStateMessage = value;
            }
        }
    }
}
