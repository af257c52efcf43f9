/*
 * Loads a license file, checks it against a registered vendor public key, its file signatures, a
 * required scope and account number, and its machine bindings, then exposes the license's keys and
 * bindings to the rest of the program. The constructor does all validation and throws on the first
 * failure, so an instance only exists for a license that passed every check. Most key values are
 * read once into readonly fields, while the add-in checks and a few properties read keys on each
 * call through GetKey, and binding values through GetBinding. Both helpers fall back to a
 * caller-supplied default when the entry is missing or null.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using dorlaVik;
using RenviVik.Helper;

namespace PritaNex
{
    public class ApplicationLicenseHandler
    {
        /// <summary>
        /// Set by the constructor before any GetKey or GetBinding call, and both helpers
        /// dereference it without a null check.
        /// </summary>
        private LicenseFile _moLicense = null;
        private readonly DateTime _FirstStartDate;
        private readonly long _TrialPeriod;
        private readonly DateTime _ExpiryDate;
        private readonly string _Description = "";
        private readonly string _Edition = "";
        private readonly bool _EnableCommandline = false;
        private readonly int _Accountnumber;
        private readonly bool _EnableDemo;
        /// <summary>
        /// This initializer is overwritten in the constructor, but a missing "License.Version" key
        /// still yields 1 through GetKey's default, which routes the add-in checks to the version-1
        /// path.
        /// </summary>
        private readonly double _LicenseVersion = 1;
        private readonly string _LicenseScope = "unknown";
        /// <summary>
        /// The direct cast throws InvalidCastException if the stored value is not a boxed bool, and
        /// a missing key yields false.
        /// </summary>
        public bool MyPersonalBooleanExample => (bool)GetKey("Application.MyPersonalBooleanExample", false);
        public string TrainingParticipants => GetKey("Training.Participants", "").ToString();


        /// <summary>
        /// Joins edition, description and the non-empty binding values into a display text.
        /// Example: edition "Pro", description "Test", bindings Company "A" and ConcurrentUser 5
        /// give "Pro - Test\nA, 5 Benutzer". Each binding is looked up twice, once to test and once
        /// to append.
        /// </summary>
        public string GetLicenseInfoString
        {
            get
            {
                var lsInfoTexts = new List<string>();

                if (!String.IsNullOrEmpty(GetBinding("Company", "").ToString()))
                {
                    lsInfoTexts.Add(GetBinding("Company", "").ToString());
                }

                if (!String.IsNullOrEmpty(GetBinding("Name", "").ToString()))
                {
                    lsInfoTexts.Add(GetBinding("Name", "").ToString());
                }

                if (!String.IsNullOrEmpty(GetBinding("WindowsUserName", "").ToString()))
                {
                    lsInfoTexts.Add("WindowsUser: " + GetBinding("WindowsUserName", "").ToString());
                }

                if (!String.IsNullOrEmpty(GetBinding("MachineName", "").ToString()))
                {
                    lsInfoTexts.Add("MachineName: " + GetBinding("MachineName", "").ToString());
                }

                if (!String.IsNullOrEmpty(GetBinding("Domain", "").ToString()))
                {
                    lsInfoTexts.Add("Domain: " + GetBinding("Domain", "").ToString());
                }

                if (!String.IsNullOrEmpty(GetBinding("MAC", "").ToString()))
                {
                    lsInfoTexts.Add("MAC: " + GetBinding("MAC", "").ToString());
                }

                if (!String.IsNullOrEmpty(GetBinding("DriveSignature", "").ToString()))
                {
                    lsInfoTexts.Add("Drive-ID: " + GetBinding("DriveSignature", "").ToString());
                }

                // A concurrent user count of 0 or a missing binding adds nothing to the list.
                if (Convert.ToInt32(GetBinding("ConcurrentUser", 0)) != 0)
                {
                    lsInfoTexts.Add(GetBinding("ConcurrentUser", 0) + " Benutzer");
                }

                return
                    Convert.ToString(!String.IsNullOrEmpty(Edition().Trim())
                        ? Edition().Trim() + " - "
                        : "") +
                    Convert.ToString(!String.IsNullOrEmpty(Description().Trim())
                        ? Description().Trim() + "\n"
                        : "") + String.Join(", ", lsInfoTexts.ToArray());
            }
        }

        /// <summary>
        /// Returns the smaller of the days to the expiry date and the trial days remaining, clamped
        /// at 0; 99999999 means neither limit applies.
        /// </summary>
        public long GetDaysLeft()
        {
            // Rückgabe: 0 = Abgelaufen
            // Bei Testlizenz wird die Prüfung auf Ablauf von null weg weitergeführt im Programm!
            long lnDays = 99999999;

            // Wenn ein Lizenz-Ablaufdatum vorhanden ist
            if (!_ExpiryDate.Equals(new DateTime(1900, 1, 1)))
            {
                // Example: expiry at midnight tomorrow and now at 10:00 gives a span of 14 hours,
                // so Days is 0, plus 1 gives 1 day left and the expiry day itself still counts.
                lnDays = Math.Min(lnDays, (long)((_ExpiryDate - System.DateTime.Now).Days + 1)); // Selber 1 Tag mehr addieren (gewünscht vom Kunden 2019.09.30, z.b. von heute
                // auf den 01.10. soll auch 1 Tag gelten), denn letzten Tag muss noch arbeiten
            }

            // Wenn eine Test-Zeitraum vorhanden ist, verwenden für die weitere Berechnung
            if (_TrialPeriod > 0)
            {
                // Example: a 30-day trial first started 10 days and a few hours ago gives 30 - 10
                // = 20, since only whole days of the elapsed span count.
                lnDays = Math.Min(lnDays, (_TrialPeriod - (System.DateTime.Now - _FirstStartDate).Days));
            }

            // Negative results from a past expiry or an exhausted trial collapse to 0.
            return lnDays > 0 ? lnDays : 0;
        }



        /// <summary>
        /// Returns the binding's Value when the binding exists and is non-null, otherwise
        /// DefaultValue, mirroring GetKey but for bindings.
        /// </summary>
        public object GetBinding(string psName, object DefaultValue)
        {
            if (_moLicense.LicenseBindingExists(psName))
            {
                object loBindingObj = _moLicense.GetLicenseBinding(psName);
                return loBindingObj != null ? ((LicenseBinding)loBindingObj).Value : DefaultValue;
            }

            return DefaultValue;
        }

        /// <summary>
        /// Used by the constructor and the add-in checks; a missing or null key yields DefaultValue
        /// unchanged, so a caller passing null gets null back.
        /// </summary>
        private object GetKey(string psName, object DefaultValue)
        {
            if (_moLicense.LicenseKeyExists(psName))
            {
                object loKeyObj = _moLicense.GetLicenseKey(psName);
                return loKeyObj != null ? ((LicenseKey)loKeyObj).Value : DefaultValue;
            }

            return DefaultValue;
        }
        public bool IsDemo()
        {
            return _EnableDemo;
        }

        /// <summary>
        /// Keeping the key name in one method lets the constructor read the command-line flag under
        /// the same name callers can query.
        /// </summary>
        public string GetCommandLineEnabledKey()
        {
            return "Application.EnableCommandLine";
        }

        public bool IsCommandLineEnabled()
        {
            return _EnableCommandline;
        }


        public string Description()
        {
            return _Description;
        }



        /// <summary>
        /// Version 1 licenses grant this add-in to everyone through a boolean key, while version 2
        /// and above grant it per Windows login. Versions strictly between 1 and 2, such as 1.5,
        /// fall through to false.
        /// </summary>
        public bool DKRisLicensed(string psWinLogin)
        {
            if (LicenseVersion() == 1)
            {
                return Convert.ToBoolean(GetKey("License.DKR", false));
            }
            else if (LicenseVersion() >= 2)
            {
                // The comma list is uppercased and split without trimming, so "ALICE,BOB" matches
                // login "bob", but "ALICE, BOB" stores " BOB" and does not. A null login throws on
                // ToUpper.
                var authorizedUsers = Convert.ToString(GetKey("License.AddIn.DKR", "")).ToUpper().Split(',');

                return authorizedUsers.Contains(psWinLogin.ToUpper());
            }
            return false;
        }

        /// <summary>
        /// Uses the same per-login list check as the version-2 add-in path, and licenses below
        /// version 2 never grant planning.
        /// </summary>
        public bool PlanningIsLicensed(string psWinLogin)
        {
            if (LicenseVersion() >= 2)
            {
                var authorizedUsers = Convert.ToString(GetKey("License.AddIn.Planung", "")).ToUpper().Split(',');

                return authorizedUsers.Contains(psWinLogin.ToUpper());
            }
            return false;
        }

        public bool HideResourcePlanning()
        {
            // True whenever a version-2 license has any planning login list at all, regardless of
            // which user is asking.
            return LicenseVersion() >= 2 && !String.IsNullOrEmpty(Convert.ToString(GetKey("License.AddIn.Planung", "")));
        }

        public bool TimeEntriesAreLicensed(string psWinLogin)
        {
            if (LicenseVersion() >= 2)
            {
                var authorizedUsers = Convert.ToString(GetKey("License.AddIn.IstZeiten", "")).ToUpper().Split(',');

                return authorizedUsers.Contains(psWinLogin.ToUpper());
            }
            return false;
        }


        public string Edition()
        {
            return _Edition;
        }

        public int AccountNumber()
        {
            return _Accountnumber;
        }

        public double LicenseVersion()
        {
            return _LicenseVersion;
        }

        public string LicenseScope()
        {
            return _LicenseScope;
        }


        /// <summary>
        /// Performs every check in order and throws on the first failure, so later steps can rely
        /// on earlier ones: the vendor entry must be found before its public key can verify
        /// signatures, and the readonly fields can only be assigned here.
        /// </summary>
        public ApplicationLicenseHandler(string psLicenseFile)
        {
            if (!File.Exists(psLicenseFile))
            {
                throw new AppFrameException("File '" + psLicenseFile + "' not found!");
            }

            _moLicense = LicenseFile.Load(psLicenseFile);

            // The license names its vendor key by GUID, and an unregistered GUID stops loading
            // before any signature is checked.
            PublicVendorKeyRegistry.Entry loEntry = PublicVendorKeyRegistry.FindLicenseKey(Convert.ToString(_moLicense.VendorKeyGuid));
            if (loEntry == null)
            {
                throw new AppFrameException("Unbekannter Herstellerschlüssel (VendorKeyGuid '" + _moLicense.VendorKeyGuid + "') in Lizenz '" + psLicenseFile + "'!");
            }

            if (!_moLicense.VerifySignature(loEntry.PublicKey))
            {
                throw new AppFrameException("Invalid license file '" + psLicenseFile + "'!");
            }
            // Also verifies the signatures of files relative to the application startup directory
            // with the same vendor public key, passing the directory with a trailing backslash.
            if (!_moLicense.VerifyFileSignatures(Handler.ApplicationStartupDir + @"\", loEntry.PublicKey))
            {
                throw new AppFrameException("Invalid file signature in '" + psLicenseFile + "'!");
            }

            // Logikprüfungen des Lizenzinhaltes
            if (!_moLicense.LicenseKeyExists("License.Scope"))
            {
                throw new System.Exception("Missing licensekey 'License.Scope'!");
            }
            else
            {
                // The scope must equal a fixed string exactly, with case and spacing as written.
                if (Convert.ToString(_moLicense.GetLicenseKey("License.Scope").Value) != "dorvitec auditManager")
                {
                    throw new System.Exception("Invalid license scope!");
                }
            }
            if (!_moLicense.LicenseKeyExists("License.Accountnumber"))
            {
                throw new System.Exception("Missing licensekey 'Accountnumber!'");
            }
            else
            {
                // A non-numeric value throws during conversion here as well, so the account number
                // must be a non-zero integer.
                if (Convert.ToInt32(_moLicense.GetLicenseKey("License.Accountnumber").Value) == 0)
                {
                    throw new System.Exception("Invalid Accountnumber!");
                }
            }

            //
            // Lizenz-Eigenschaften holen
            // 
            try
            {
                // If reading the first startup date throws, 1900-01-01 is used instead, so with a
                // trial period set GetDaysLeft computes a large elapsed span and returns 0.
                _FirstStartDate = _moLicense.GetFirstStartupDate();
            }
            catch (Exception)
            {
                _FirstStartDate = new DateTime(1900, 1, 1);
            }

            _TrialPeriod = Convert.ToInt64(GetKey("License.TrialPeriod", 0));

            _ExpiryDate = Convert.ToDateTime(GetKey("License.ExpiryDate", null));

            _Description = GetKey("License.Description", "").ToString();

            _Edition = GetKey("License.Edition", "").ToString();

            _EnableDemo = Convert.ToBoolean(GetKey("Application.EnableDemo", false));

            _EnableCommandline = Convert.ToBoolean(GetKey(GetCommandLineEnabledKey(), false));

            _Accountnumber = Convert.ToInt32(GetKey("License.Accountnumber", 0));

            _LicenseVersion = Convert.ToDouble(GetKey("License.Version", 1));

            _LicenseScope = GetKey("License.Scope", "").ToString();

            //
            // Bindings prüfen
            //
            if (!_moLicense.CheckBindings())
            {
                // Bindings aufbereiten, um einen Fehlertext zu erzeugen
                var lsBindings = new List<string>();

                // Each binding is listed with its stored value so the error text shows what the
                // license expected.
                foreach (LicenseBinding loBinding in _moLicense.LicenseBindings)
                {
                    lsBindings.Add(loBinding.Name + "=" + Convert.ToString(loBinding.Value));
                }

                throw new AppFrameException("Invalid bindings (" + String.Join(", ", lsBindings.ToArray()) + ") in file '" + psLicenseFile + "'");
            }
        }

        /// <summary>
        /// Delegates to the license file's own lookup of the current Windows user.
        /// </summary>
        public string GetCurrentWinUser()
        {
            return _moLicense.getCurrentWinUser();
        }
    }
}
