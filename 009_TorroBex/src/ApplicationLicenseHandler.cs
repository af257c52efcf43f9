/*
 * Loads a license file, checks it against a registered vendor public key, and reads licensed
 * options into fields. The constructor does the work in a fixed order: load, vendor key lookup,
 * license signature, file signatures, scope, then key values and user level, and bindings last.
 * Any failed step throws an exception. Afterwards, callers read the cached fields through
 * accessors, or ask for raw values through GetKey and GetBinding, which fall back to a given
 * default. GetDaysLeft merges the expiry date and the trial period into one count.
 */
using System;
using System.IO;
using System.ComponentModel;
using System.Windows.Forms;
using ValbeTo.Helper;
using System.Collections.Generic;
using System.Linq;

using dorlaVik;

namespace TorroBex
{
	public class ApplicationLicenseHandler
	{
		private string _msApplicationLicenseFile = "";

		private LicenseFile _moLicense;

		private string _Description = "";
		private string _Edition = "";
		/// <summary>
		/// Falls back to 1900-01-01 when the license cannot supply a first start date.
		/// </summary>
		private DateTime _FirstStartDate;
		private long _TrialPeriod;
		/// <summary>
		/// 1900-01-01 marks "no expiry date" for GetDaysLeft.
		/// </summary>
		private DateTime _ExpiryDate;

		private int _UserLevel;
		private bool _EnableCommandline;
		private bool _EnableDemo;

		#region Properties
		#region MyPersonalBooleanExample
		public bool MyPersonalBooleanExample
		{
			get
			{
				return Convert.ToBoolean(GetKey("Application.MyPersonalBooleanExample", false));
			}
		}
		#endregion
		#region TrainingParticipants
		public string TrainingParticipants
		{
			get
			{
				return Convert.ToString(GetKey("Training.Participants", ""));
			}
		}
		#endregion
		#region LicenseInfoString
		/// <summary>
		/// Builds a display text such as "E - D\nC, MachineName: M". Company and Name appear bare,
		/// other bindings get a label, and ConcurrentUser only appears when it is non-zero.
		/// </summary>
		public string GetLicenseInfoString
		{
			get
			{
				List<string> lstBindings = new List<string>();

				if (!string.IsNullOrEmpty(Convert.ToString(GetBinding("Company", ""))))
				{
					lstBindings.Add(Convert.ToString(GetBinding("Company", "")));
				}

				if (!string.IsNullOrEmpty(Convert.ToString(GetBinding("Name", ""))))
				{
					lstBindings.Add(Convert.ToString(GetBinding("Name", "")));
				}

				if (!string.IsNullOrEmpty(Convert.ToString(GetBinding("WindowsUserName", ""))))
				{
					lstBindings.Add("WindowsUser: " + Convert.ToString(GetBinding("WindowsUserName", "")));
				}

				if (!string.IsNullOrEmpty(Convert.ToString(GetBinding("MachineName", ""))))
				{
					lstBindings.Add("MachineName: " + Convert.ToString(GetBinding("MachineName", "")));
				}

				if (!string.IsNullOrEmpty(Convert.ToString(GetBinding("Domain", ""))))
				{
					lstBindings.Add("Domain: " + Convert.ToString(GetBinding("Domain", "")));
				}

				if (!string.IsNullOrEmpty(Convert.ToString(GetBinding("MAC", ""))))
				{
					lstBindings.Add("MAC: " + Convert.ToString(GetBinding("MAC", "")));
				}

				if (!string.IsNullOrEmpty(Convert.ToString(GetBinding("DriveSignature", ""))))
				{
					lstBindings.Add("Drive-ID: " + Convert.ToString(GetBinding("DriveSignature", "")));
				}

				if (Convert.ToInt32(GetBinding("ConcurrentUser", 0)) != 0)
				{
					lstBindings.Add("Concurrent User: " + Convert.ToString(GetBinding("ConcurrentUser", 0)));
				}

				// The " - " after the edition and the newline after the description are added only
				// when the trimmed value is non-empty.
				return Convert.ToString(string.IsNullOrEmpty(Edition().Trim()) ? "" : Edition().Trim() + " - ") +
				           Convert.ToString(string.IsNullOrEmpty(Description().Trim()) ? "" : Description().Trim() + "\n") +
				           string.Join(", ", lstBindings.ToArray());
			}
		}
		#endregion
		#endregion


		#region ApplicationLicenseHandler(psLicenseFile)
		public ApplicationLicenseHandler(string psLicenseFile)
		{
			_msApplicationLicenseFile = psLicenseFile;

			if (!File.Exists(psLicenseFile))
			{
				throw(new AppFrameException("File '" + psLicenseFile + "' not found!"));
			}

			_moLicense = LicenseFile.Load(psLicenseFile);

			//Herstellerschlüssel prüfen:
			PublicVendorKeyRegistry.Entry loEntry = PublicVendorKeyRegistry.FindLicenseKey(Convert.ToString(_moLicense.VendorKeyGuid));
			// The vendor is looked up by the string form of VendorKeyGuid; its public key is used
			// for both signature checks below.
			if (loEntry == null)
			{
				throw (new AppFrameException("Unbekannter Herstellerschlüssel (VendorKeyGuid '" + _moLicense.VendorKeyGuid.ToString() + "') in Lizenz '" + psLicenseFile + "'!"));
			}

			if (!_moLicense.VerifySignature(loEntry.PublicKey))
			{
				throw(new AppFrameException("Invalid license file '" + psLicenseFile + "'!"));
			}

			// File signatures are resolved relative to the startup directory, so a trailing
			// backslash is appended.
			if (!_moLicense.VerifyFileSignatures(Handler.ApplicationStartupDir + "\\", loEntry.PublicKey))
			{
				throw(new AppFrameException("Invalid file signature in '" + psLicenseFile + "'!"));
			}

			// A missing scope key and a scope that does not match the exact expected text give the
			// same error.
			if (!(_moLicense.LicenseKeyExists("License.Scope")))
			{
				throw(new AppFrameException("Invalid license scope!"));
			}
			else if (Convert.ToString(_moLicense.GetLicenseKey("License.Scope").Value) != "dorvitec auditEditor")
			{
				throw(new AppFrameException("Invalid license scope!"));
			}

			#region Licensekeys setzen
			// Setzen der benötigten Licensekeys:
			// Die Schlüssel müssen NACHDEM die Lizenzdatei als solche  u n d  deren 
			// Signaturen erfolgreich geprüft wurden verwendet werden!

			try
			{
				// If the first start date cannot be read, 1900-01-01 is used. With a trial period
				// set, this drives GetDaysLeft to 0.
				_FirstStartDate = _moLicense.GetFirstStartupDate();
			}
			catch (Exception)
			{
				_FirstStartDate = new DateTime(1900, 1, 1);
			}
			_TrialPeriod = Convert.ToInt64(GetKey("License.TrialPeriod", 0));

			_ExpiryDate = Convert.ToDateTime(GetKey("License.ExpiryDate", new DateTime(1900, 1, 1)));

			_Description = Convert.ToString(GetKey("License.Description", ""));
			_Edition = Convert.ToString(GetKey("License.Edition", ""));

			_EnableDemo = Convert.ToBoolean(GetKey("Application.EnableDemo", false));

			// The user level comes from the current Windows login and is fixed at construction.
			SetupUserLevel(GetCurrentWinUser());

			// Uses the same key name that GetCommandLineEnabledKey exposes to callers.
			_EnableCommandline = Convert.ToBoolean(GetKey(GetCommandLineEnabledKey(), false));
			#endregion

			#region Bindings prüfen
			// Bindings are checked only after every field is set. The message lists all bindings
			// with their values, not just the failing ones.
			if (!(_moLicense.CheckBindings()))
			{
				List<string> lstBindingsInvalid = new List<string>();
				foreach (LicenseBinding loLicenseBinding in _moLicense.LicenseBindings)
				{
					lstBindingsInvalid.Add(loLicenseBinding.Name + "=" + Convert.ToString(loLicenseBinding.Value));
				}

				throw(new BindingException("Invalid bindings (" + string.Join(", ", lstBindingsInvalid.ToArray()) + ") in file '" + psLicenseFile + "'"));
			}
			#endregion
		}
		#endregion


		#region public long GetDaysLeft()
		public long GetDaysLeft()
		{
			// 99999999 stands for "unlimited" when neither an expiry date nor a trial period
			// applies.
			long llReturnVal = 99999999;

			if (!(_ExpiryDate.Equals(new DateTime(1900, 01, 01))))
			{
				// The expiry day itself counts as a remaining day. For example, 10.5 days ahead
				// gives .Days 10, plus 1, so 11.
				llReturnVal = Math.Min(llReturnVal, (long)((_ExpiryDate - DateTime.Now).Days + 1));
			}

			if (_TrialPeriod > 0)
			{
				// For example, a 30-day trial started 12 days ago leaves 18. The smaller of this
				// and the expiry count wins.
				llReturnVal = Math.Min(llReturnVal, _TrialPeriod - (DateTime.Now - _FirstStartDate).Days);
			}

			// Zero or negative results are clamped to 0.
			if (llReturnVal > 0)
			{
				return llReturnVal;
			}

			return 0;
		}
		#endregion


		#region GetCurrentWinUser
		public string GetCurrentWinUser()
		{
			return _moLicense.getCurrentWinUser();
		}
		#endregion


		#region GetBinding(psName, DefaultValue)
		/// <summary>
		/// Returns the binding's Value. When the binding is absent or null, it returns
		/// DefaultValue, so callers pass a default whose type their Convert call can handle.
		/// </summary>
		public object GetBinding(string psName, object DefaultValue)
		{
			object loValue = null;
			loValue = DefaultValue;
			if (_moLicense.LicenseBindingExists(psName))
			{
				loValue = _moLicense.GetLicenseBinding(psName);
				if (loValue != null)
				{
					loValue = ((LicenseBinding)loValue).Value;
				}
				else
				{
					loValue = DefaultValue;
				}
			}
			else
			{
				loValue = DefaultValue;
			}

			return loValue;
		}
		#endregion


		#region public bool IsDemo()
		public bool IsDemo()
		{
			return _EnableDemo;
		}
		#endregion


		#region GetKey(psName, DefaultValue)
		/// <summary>
		/// Works like GetBinding but for license keys. The constructor uses it only after the
		/// signatures have been verified.
		/// </summary>
		private object GetKey(string psName, object DefaultValue)
		{
			object loValue = null;
			loValue = DefaultValue;
			if (_moLicense.LicenseKeyExists(psName))
			{
				loValue = _moLicense.GetLicenseKey(psName);
				if (loValue != null)
				{
					loValue = ((LicenseKey)loValue).Value;
				}
				else
				{
					loValue = DefaultValue;
				}
			}
			else
			{
				loValue = DefaultValue;
			}
			return loValue;
		}
		#endregion


		#region GetCommandLineEnabledKey()
		public string GetCommandLineEnabledKey()
		{
			return "Application.EnableCommandLine";
		}
		#endregion


		#region IsCommandLineEnabled()
		public bool IsCommandLineEnabled()
		{
			return _EnableCommandline;
		}
		#endregion


		#region public string Description()
		public string Description()
		{
			return _Description;
		}
		#endregion

		#region Edition()
		public string Edition()
		{
			return _Edition;
		}
		#endregion

		#region public int UserLevel()
		public int UserLevel()
		{
			return _UserLevel;
		}
		#endregion

		#region public int GetUserLevelForLogin(string psWinLogin)
		/// <summary>
		/// Application.UserLevels is a comma-separated list of "login" or "login|level" entries,
		/// matched case-insensitively after trimming. With "A|3,B", login a gives 3, and both B and
		/// C give 1. A non-numeric level makes Convert.ToInt32 throw FormatException.
		/// </summary>
		public int GetUserLevelForLogin(string psWinLogin)
		{
			int liReturn = 0;
			string[] strLogins = ((string)GetKey("Application.UserLevels", "")).Split(Convert.ToChar(","));
			string lcSearchFor = psWinLogin.Trim().ToUpper();

			//Wenn Login NICHT in der Liste der Logins enthalten ist, dann UserLevel 1 zurückgeben
			liReturn = 1;

			foreach (string lcLogin in strLogins)
			{
				string[] strParams = lcLogin.Split(Convert.ToChar("|"));
				if (strParams[0].Trim().ToUpper().Equals(lcSearchFor))
				{
					if (strParams.Count() > 1)
					{
						//UserLevel gesucht
						liReturn = Convert.ToInt32(strParams[1].Trim());
						break;
					}
					else
					{
						liReturn = 1;
						break;
					}
				}
			}
			return liReturn;
		}
		#endregion


		#region public void SetupUserLevel(string psWinLogin)
		/// <summary>
		/// Normalizes the login, then stores the result of GetUserLevelForLogin in _UserLevel,
		/// which UserLevel() returns.
		/// </summary>
		public void SetupUserLevel(string psWinLogin)
		{
			string[] strLogins = ((string)GetKey("Application.UserLevels", "")).Split(Convert.ToChar(","));

			//Gesuchter User
			string lcSearchFor = psWinLogin.Trim().ToUpper();

			_UserLevel = GetUserLevelForLogin(lcSearchFor);
		}
		#endregion


		#region public bool IstzeitenisLicensed(string psWinLogin)
		/// <summary>
		/// True when the uppercased login appears in the comma-separated License.AddIn.IstZeiten
		/// list. Entries are not trimmed, so any space after a comma becomes part of that entry.
		/// </summary>
		public bool IstzeitenisLicensed(string psWinLogin)
		{
			return Convert.ToString(GetKey("License.AddIn.IstZeiten", "")).ToUpper().Split(Convert.ToChar(",")).Contains(psWinLogin.ToUpper());
		}
		#endregion
	}
}
