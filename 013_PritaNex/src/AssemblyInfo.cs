using System;
using System.Collections.Specialized;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

#if TORROBEX
namespace TorroBex
#else
namespace PritaNex
#endif
{


    public class AssemblyInfo
    {
        private Assembly _EntryAssembly;
        public string Version
        {
            get { return EntryAssemblyAttrib("version"); }
        }
        public string ApplicationTitle
        {
            get { return EntryAssemblyAttrib("title"); }
        }
        public string BuildDate
        {
            get { return EntryAssemblyAttrib("builddate"); }
        }

        public string Copyright
        {
            get { return EntryAssemblyAttrib("copyright"); }
        }

        public string Company
        {
            get { return EntryAssemblyAttrib("company"); }
        }

        NameValueCollection _EntryAssemblyAttribCollection;

        public AssemblyInfo()
        {
            if (_EntryAssembly == null)
                _EntryAssembly = System.Reflection.Assembly.GetEntryAssembly();
            if (_EntryAssembly == null)
                _EntryAssembly = System.Reflection.Assembly.GetExecutingAssembly();
            _EntryAssemblyAttribCollection = AssemblyAttribs(_EntryAssembly);
        }

        private static DateTime AssemblyLastWriteTime(Assembly a)
        {
            try
            {
                return File.GetLastWriteTime(a.Location);
            }
            catch (Exception)
            {
                return DateTime.MaxValue;
            }
        }

        private static DateTime AssemblyBuildDate(Assembly a, Boolean ForceFileDate = false)
        {
            Version Version;
            DateTime BuildDate;
            Version = a.GetName().Version;
            if (ForceFileDate)
            {
                BuildDate = AssemblyLastWriteTime(a);
            }
            else
            {
                var reference = DateTime.Parse("01/01/2000");
                reference = reference.AddDays(Version.Build);
                BuildDate = reference.AddSeconds(Version.Revision * 2);
                if (TimeZone.IsDaylightSavingTime(BuildDate, TimeZone.CurrentTimeZone.GetDaylightChanges(BuildDate.Year)))
                {
                    BuildDate = BuildDate.AddHours(1);
                }
                if (BuildDate > DateTime.Now | Version.Build < 730 | Version.Revision == 0)
                {
                    BuildDate = AssemblyLastWriteTime(a);
                }
            }

            return BuildDate;
        }


        private NameValueCollection AssemblyAttribs(System.Reflection.Assembly poEntryAssembly)
        {
            string sFullAttribName;
            string sAttribName;
            string sAttribValue;
            NameValueCollection rslt = new NameValueCollection();
            Regex oRegEx = new Regex(@"(\.Assembly|\.)(?<Name>[^.]*)Attribute$", RegexOptions.IgnoreCase);

            foreach (Object oAttribute in poEntryAssembly.GetCustomAttributes(false))
            {
                sFullAttribName = oAttribute.GetType().ToString();
                sAttribName = oRegEx.Match(sFullAttribName).Groups["Name"].ToString();
                sAttribValue = "";
                switch (sFullAttribName ?? "")
                {
                    case "System.Reflection.AssemblyCompanyAttribute":
                        sAttribValue = ((AssemblyCompanyAttribute)oAttribute).Company.ToString();
                        break;

                    case "System.Reflection.AssemblyKeyFileAttribute":
                        sAttribValue = ((AssemblyKeyFileAttribute)oAttribute).KeyFile.ToString();
                        break;

                    case "System.Reflection.AssemblyProductAttribute":
                        sAttribValue = ((AssemblyProductAttribute)oAttribute).Product.ToString();
                        break;

                    case "System.Reflection.AssemblyCopyrightAttribute":
                        sAttribValue = ((AssemblyCopyrightAttribute)oAttribute).Copyright.ToString();
                        break;

                    case "System.Reflection.AssemblyDelaySignAttribute":
                        sAttribValue = ((AssemblyDelaySignAttribute)oAttribute).DelaySign.ToString();
                        break;

                    case "System.Reflection.AssemblyTrademarkAttribute":
                        sAttribValue = ((AssemblyTrademarkAttribute)oAttribute).Trademark.ToString();
                        break;

                    case "System.Runtime.InteropServices.GuidAttribute":
                        sAttribValue = ((GuidAttribute)oAttribute).Value.ToString();
                        break;

                    case "System.Resources.NeutralResourcesLanguageAttribute":
                        sAttribValue = ((System.Resources.NeutralResourcesLanguageAttribute)oAttribute).CultureName.ToString();
                        break;

                    case "System.Resources.SatelliteContractVersionAttribute":
                        sAttribValue = ((System.Resources.SatelliteContractVersionAttribute)oAttribute).Version.ToString();
                        break;

                    case "System.Runtime.InteropServices.ComVisibleAttribute":
                        sAttribValue = ((ComVisibleAttribute)oAttribute).Value.ToString();
                        break;

                    case "System.CLSCompliantAttribute":
                        sAttribValue = ((CLSCompliantAttribute)oAttribute).IsCompliant.ToString();
                        break;

                    case "System.Diagnostics.DebuggableAttribute":
                        sAttribValue = ((System.Diagnostics.DebuggableAttribute)oAttribute).IsJITTrackingEnabled.ToString();
                        break;

                    case "System.Reflection.AssemblyConfigurationAttribute":
                        sAttribValue = ((AssemblyConfigurationAttribute)oAttribute).Configuration.ToString();
                        break;

                    case "System.Reflection.AssemblyDefaultAliasAttribute":
                        sAttribValue = ((AssemblyDefaultAliasAttribute)oAttribute).DefaultAlias.ToString();
                        break;

                    case "System.Reflection.AssemblyDescriptionAttribute":
                        sAttribValue = ((AssemblyDescriptionAttribute)oAttribute).Description.ToString();
                        break;

                    case "System.Reflection.AssemblyInformationalVersionAttribute":
                        sAttribValue = ((AssemblyInformationalVersionAttribute)oAttribute).InformationalVersion.ToString();
                        break;

                    case "System.Reflection.AssemblyTitleAttribute":
                        sAttribValue = ((AssemblyTitleAttribute)oAttribute).Title.ToString();
                        break;

                    case "System.Runtime.InteropServices.ComCompatibleVersionAttribute":
                        ComCompatibleVersionAttribute oComCompatibleVersionAttribute = default(ComCompatibleVersionAttribute);
                        oComCompatibleVersionAttribute = (ComCompatibleVersionAttribute)oAttribute;
                        sAttribValue = oComCompatibleVersionAttribute.MajorVersion + "." + oComCompatibleVersionAttribute.MinorVersion + "." + oComCompatibleVersionAttribute.RevisionNumber + "." + oComCompatibleVersionAttribute.BuildNumber;
                        break;

                    case "System.Runtime.InteropServices.TypeLibVersionAttribute":
                        TypeLibVersionAttribute oTypeLibVersionAttribute = default(TypeLibVersionAttribute);
                        oTypeLibVersionAttribute = (TypeLibVersionAttribute)oAttribute;
                        sAttribValue = oTypeLibVersionAttribute.MajorVersion + "." + oTypeLibVersionAttribute.MinorVersion;
                        break;

                    case "System.Security.AllowPartiallyTrustedCallersAttribute":
                        sAttribValue = "(Present)";
                        break;

                    default:
                        sAttribValue = sFullAttribName;
                        break;

                }

                if (string.IsNullOrEmpty(rslt[sAttribName]))
                   rslt.Add(sAttribName, sAttribValue);
            }


            // Additional Properties handled "live" at runtime - CodeBase, BuildDate and Location
            try
            {
                rslt.Add("CodeBase", poEntryAssembly.CodeBase.Replace(@"file:///", ""));
            }
            catch (NotSupportedException)
            {
                rslt.Add("CodeBase", "(not supported)");
            }

            var oDate = AssemblyBuildDate(poEntryAssembly);
            if (oDate == DateTime.MaxValue)
            {
                rslt.Add("BuildDate", "(unknown)");
            }
            else
            {
                rslt.Add("BuildDate", oDate.ToString("yyyy-MM-dd hh:mm tt"));
            }

            try
            {
                rslt.Add("Location", poEntryAssembly.Location);
            }
            catch (NotSupportedException)
            {
                rslt.Add("Location", "(not supported)");
            }

            try
            {
                if (poEntryAssembly.GetName().Version.Major == 0 & poEntryAssembly.GetName().Version.Minor == 0)
                {
                    rslt.Add("Version", "(unknown)");
                }
                else
                {
                    rslt.Add("Version", poEntryAssembly.GetName().Version.ToString());
                }
            }
            catch (Exception)
            {
                rslt.Add("Version", "(unknown)");

            }
            rslt.Add("FullName", poEntryAssembly.FullName);


            return rslt;
        }

        public string EntryAssemblyAttrib(string strName)
        {

            if (string.IsNullOrEmpty(_EntryAssemblyAttribCollection[strName]))
                return "<Assembly: Assembly" + strName + "(\"\")>";
            return _EntryAssemblyAttribCollection[strName].ToString();
        }
    }
}
