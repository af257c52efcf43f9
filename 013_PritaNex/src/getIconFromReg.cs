using System;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace PritaNex
{
    /// <summary>
    /// The icon Windows shows for a file extension: HKEY_CLASSES_ROOT\.ext names the file type, and
    /// the type's DefaultIcon value ("path,index") names the icon. Null when any step finds nothing,
    /// so callers fall back to their own image.
    /// </summary>
    public static class getIconFromReg
    {
        [DllImport("shell32.dll", CharSet = CharSet.Auto)]
        private static extern uint ExtractIconEx(string lpszFile, int nIconIndex, IntPtr[] phiconLarge, IntPtr[] phiconSmall, uint nIcons);

        [DllImport("user32.dll")]
        private static extern bool DestroyIcon(IntPtr hIcon);

        /// <param name="psExtension">file extension, with or without the leading dot</param>
        /// <param name="pbLargeIcon">true for the large (32x32) icon, false for the small (16x16) one</param>
        public static System.Drawing.Icon GetIcon(string psExtension, bool pbLargeIcon = false)
        {
            try
            {
                if (string.IsNullOrEmpty(psExtension))
                    return null;
                if (!psExtension.StartsWith("."))
                    psExtension = "." + psExtension;

                string lsFileType;
                using (RegistryKey loExtKey = Registry.ClassesRoot.OpenSubKey(psExtension))
                    lsFileType = loExtKey?.GetValue(string.Empty) as string;
                if (string.IsNullOrEmpty(lsFileType))
                    return null;

                string lsIconValue;
                using (RegistryKey loIconKey = Registry.ClassesRoot.OpenSubKey(lsFileType + @"\DefaultIcon"))
                    lsIconValue = loIconKey?.GetValue(string.Empty) as string;
                if (string.IsNullOrEmpty(lsIconValue))
                    return null;

                // Without ",index" the first icon of the file is meant.
                string lsFile = lsIconValue;
                int liIndex = 0;
                int liComma = lsIconValue.LastIndexOf(',');
                if (liComma > 0 && int.TryParse(lsIconValue.Substring(liComma + 1).Trim(), out int liParsed))
                {
                    lsFile = lsIconValue.Substring(0, liComma);
                    liIndex = liParsed;
                }
                lsFile = Environment.ExpandEnvironmentVariables(lsFile.Trim().Trim('"'));

                IntPtr[] laLarge = new IntPtr[1];
                IntPtr[] laSmall = new IntPtr[1];
                if (ExtractIconEx(lsFile, liIndex, laLarge, laSmall, 1) == 0)
                    return null;

                IntPtr lhIcon = pbLargeIcon ? laLarge[0] : laSmall[0];
                System.Drawing.Icon loIcon = lhIcon == IntPtr.Zero ? null : (System.Drawing.Icon)System.Drawing.Icon.FromHandle(lhIcon).Clone();
                foreach (IntPtr lhHandle in new[] { laLarge[0], laSmall[0] })
                {
                    if (lhHandle != IntPtr.Zero)
                        DestroyIcon(lhHandle);
                }
                return loIcon;
            }
            catch (Exception)
            {
                // No registry entry that can be read, or no shell to extract from (e.g. under Mono).
                return null;
            }
        }
    }
}
