using System;
using System.IO;
using System.Collections;
using Microsoft.Win32;
using System.Windows.Forms;
using System.Security;

#if TORROBEX
namespace TorroBex
#else
namespace PritaNex
#endif
{
    /// <summary>
    /// Stellt die Schnittstell zum System für das Öffnen von Dateien mit externen Programmen (Beispielsweise MS WORD, Acrobat Reader) zur verfügung.
    /// </summary>
    public class FileAssociationHandler
    {
        FileType FileInfo;
        /// <summary>
        /// Everything is written under HKEY_CURRENT_USER, so registration needs no administrator
        /// rights and applies only to this user.
        /// </summary>
        readonly String msRegClassesPath = "Software\\Classes\\";

        public FileAssociationHandler()
        {
            FileInfo = new FileType();
            FileInfo.Commands.Captions = new ArrayList();
            FileInfo.Commands.Commands = new ArrayList();
        }

        public String ProperName
        {
            get
            {
                return FileInfo.ProperName;
            }
            set
            {
                FileInfo.ProperName = value;
            }
        }

        public String FullName
        {
            get
            {
                return FileInfo.FullName;
            }
            set
            {
                FileInfo.FullName = value;
            }
        }

        public String ContentType
        {
            get
            {
                return FileInfo.ContentType;
            }
            set
            {
                FileInfo.ContentType = value;
            }
        }

        public String Extension
        {
            get
            {
                return FileInfo.Extension;
            }
            set
            {
                // Accepts "txt" or ".txt" and stores ".txt"; an empty string makes Substring
                // throw.
                if (value.Substring(0, 1) != ".")
                    value = "." + value;
                FileInfo.Extension = value;
            }
        }

        public Int16 IconIndex
        {
            get
            {
                return FileInfo.IconIndex;
            }
            set
            {
                FileInfo.IconIndex = value;
            }
        }

        public String IconPath
        {
            get
            {
                return FileInfo.IconPath;
            }
            set
            {
                FileInfo.IconPath = value;
            }
        }

        public void AddCommand(String Caption, String Command)
        {
            if (Caption == null || Command == null)
                throw new ArgumentNullException();

            FileInfo.Commands.Captions.Add(Caption);
            FileInfo.Commands.Commands.Add(Command);
        }

        public Boolean IsUpToDate()
        {
            Boolean FileAssocIsUpToDate = true;

            if (String.IsNullOrEmpty(Extension) || String.IsNullOrEmpty(ProperName))
                throw new ArgumentException();

            try
            {
                Int32 i;

                // If the Classes key itself is missing, OpenSubKey returns null and the chained
                // call throws, which surfaces as the SecurityException below.
                RegistryKey key = Registry.CurrentUser.OpenSubKey(msRegClassesPath, false).OpenSubKey(Extension, false);
                if (key == null)
                    return false;
                    
                // The default "ProperName" means a key with no default value counts as matching.
                if (Convert.ToString(key.GetValue("", ProperName)) != ProperName)
                    FileAssocIsUpToDate = false;

                key.Close();

                if (FileAssocIsUpToDate == false) return false;

                key = Registry.CurrentUser.OpenSubKey(msRegClassesPath, false).OpenSubKey(ProperName, false);
                if (key == null)
                    return false;

                if (Convert.ToString(key.GetValue("", FullName)) != (FullName ?? ""))
                    FileAssocIsUpToDate = false;

                key.Close();

                if (FileAssocIsUpToDate == false) return false;

                key = Registry.CurrentUser.OpenSubKey(msRegClassesPath, false).OpenSubKey(ProperName + @"\DefaultIcon");
                if (key == null)
                {
                    if (!String.IsNullOrEmpty(IconPath))
                        return false;
                }
                else
                {
                    // Expected form is "path,index", for example "app.exe,0"; Create writes the same
                    // form.
                    if (Convert.ToString(key.GetValue("")) != IconPath + "," + IconIndex.ToString())
                        FileAssocIsUpToDate = false;

                    key.Close();
                }

                if (FileAssocIsUpToDate == false) return false;

                for (i = 0; i <= FileInfo.Commands.Captions.Count - 1; i++)
                {
                    // Only the commands added to this instance are checked; extra verbs already in
                    // the registry do not make it out of date.
                    key = Registry.CurrentUser.OpenSubKey(msRegClassesPath, false).OpenSubKey(ProperName + @"\Shell\" + Convert.ToString(FileInfo.Commands.Captions[i]), false);
                    if (key == null)
                        return false;

                    key = key.OpenSubKey("Command", false);
                    if (key == null)
                        return false;

                    if (Convert.ToString(key.GetValue("")) != Convert.ToString(FileInfo.Commands.Commands[i]))
                        FileAssocIsUpToDate = false;

                    key.Close();

                    if (FileAssocIsUpToDate==false) return false;
                }
            }
            catch
            {
                // Every failure, including a missing key, becomes a SecurityException, and the
                // original cause is lost.
                throw new SecurityException();
            }

            return FileAssocIsUpToDate;
        }

        public void Create()
        {
            try
            {
                // Remove runs first so stale verbs and values from an older registration are gone;
                // its ArgumentException for missing names is ignored here and raised again by the
                // check below.
                Remove();
            }
            catch(ArgumentException){}

            if (String.IsNullOrEmpty(Extension) || String.IsNullOrEmpty(ProperName))
                throw new ArgumentException();

            try
            {
                Int32 i;

                RegistryKey key = Registry.CurrentUser.OpenSubKey(msRegClassesPath, true).CreateSubKey(Extension);
                key.SetValue("", ProperName);

                // The Content Type value is written only when the string is non-empty.
                if (ContentType != null && !String.IsNullOrEmpty(ContentType))
                    key.SetValue("Content Type", ContentType);

                key.Close();

                key = Registry.CurrentUser.OpenSubKey(msRegClassesPath, true).CreateSubKey(ProperName);
                key.SetValue("", FullName ?? "");
                key.Close();

                if (!String.IsNullOrEmpty(IconPath))
                {
                    key = Registry.CurrentUser.OpenSubKey(msRegClassesPath, true).CreateSubKey(ProperName + @"\DefaultIcon");
                    key.SetValue("", IconPath + "," + IconIndex.ToString());
                    key.Close();
                }

                // Captions and Commands are filled in step by AddCommand, so index i pairs a
                // caption with its command.
                for (i = 0; i <= FileInfo.Commands.Captions.Count - 1; i++)
                {
                    key = Registry.CurrentUser.OpenSubKey(msRegClassesPath, true).CreateSubKey(ProperName + @"\Shell\" + Convert.ToString(FileInfo.Commands.Captions[i]));
                    key = key.CreateSubKey("Command");
                    key.SetValue("", FileInfo.Commands.Commands[i]);
                    key.Close();
                }
            }
            catch
            {
                throw new SecurityException();
            }
        }

        public void Remove()
        {
            if (Extension == null || ProperName == null)
                throw new ArgumentNullException();

            if (String.IsNullOrEmpty(Extension) || String.IsNullOrEmpty(ProperName))
                throw new ArgumentException();

            // The false argument keeps a missing tree from throwing, so Remove also works when
            // nothing was registered.
            Registry.CurrentUser.DeleteSubKeyTree(msRegClassesPath + Extension, false);
            Registry.CurrentUser.DeleteSubKeyTree(msRegClassesPath + ProperName, false);
        }

        public Boolean FileExtensionRegistered()
        {
            // A null Extension gives just the Classes path, which normally exists, so this returns
            // true.
            if (Registry.CurrentUser.OpenSubKey(msRegClassesPath + Extension) != null)
                return true;
            else
                return false;
        }
    }
}
