/*
 * Stores user settings that persist between runs: window bounds and state per form, keyed by the
 * form's Name; typed key/value lists for numbers, strings and flags; and a recent-files list. Each
 * Set method overwrites any earlier value for its key. Each Restore method falls back to a
 * caller-given default when the key is absent.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace PritaNex
{
    [Serializable]
    public class FormSettings
    {
        public int Left;
        public int Top;
        public int WindowState;
        /// <summary>
        /// The 400 by 400 size stays in use when an entry is first created while the form is not in
        /// the normal state.
        /// </summary>
        public int Width = 400;
        public int Height = 400;
    }


    [Serializable]
    public class DynamicSettings
    {
        public SerializableDictionary<string, long> NumericValueList = new SerializableDictionary<string, long>();
        public SerializableDictionary<string, string> StringValueList = new SerializableDictionary<string, string>();

        public SerializableDictionary<string, bool> BooleanValueList = new SerializableDictionary<string, bool>();

        public SerializableDictionary<string, FormSettings> FormSizeList = new SerializableDictionary<string, FormSettings>();

        public List<string> RecentFileList = new List<string>();

        /// <summary>
        /// Creates the entry for a new form name on the first call and updates it in place
        /// afterwards, so forms sharing a Name share one entry.
        /// </summary>
        public void SetFormSettings(Form poForm)
        {
            FormSettings oFormSettings;
            if (FormSizeList.ContainsKey(poForm.Name))
                oFormSettings = FormSizeList[poForm.Name];
            else
            {
                oFormSettings = new FormSettings();
                FormSizeList.Add(poForm.Name, oFormSettings);
            }

            // Bounds are captured only in the normal state, so closing while maximized or
            // minimized keeps the last normal position and size.
            if (poForm.WindowState == FormWindowState.Normal)
            {
                oFormSettings.Left = poForm.Left;
                oFormSettings.Top = poForm.Top;
                oFormSettings.Width = poForm.Width;
                oFormSettings.Height = poForm.Height;
            }

            // A minimized form is stored as Normal, so a restore never reopens the window
            // minimized; Maximized is stored as it is.
            if (poForm.WindowState == FormWindowState.Minimized)
            {
                oFormSettings.WindowState = (int)FormWindowState.Normal;
            }
            else
            {
                oFormSettings.WindowState = Convert.ToInt32(poForm.WindowState);
            }

        }

        /// <summary>
        /// A stored entry takes precedence over poDefaultSettings; with neither, the form is left
        /// unchanged. The window state is applied last, after the normal bounds are set.
        /// </summary>
        public void RestoreFormSettings(Form poForm, FormSettings poDefaultSettings = null)
        {
            FormSettings oFormSettings = poDefaultSettings;
            if (FormSizeList.ContainsKey(poForm.Name))
                oFormSettings = FormSizeList[poForm.Name];
            if (oFormSettings != null)
            {
                poForm.Left = oFormSettings.Left;
                poForm.Top = oFormSettings.Top;
                poForm.Width = oFormSettings.Width;
                poForm.Height = oFormSettings.Height;
                poForm.WindowState = (FormWindowState)oFormSettings.WindowState;
            }
        }

        /// <summary>
        /// Remove followed by Add acts as an overwrite, because Add alone throws on an existing
        /// key. The Boolean and String setters follow the same pattern.
        /// </summary>
        public void SetNumericValue(string psKey, long plValue)
        {
            if (NumericValueList.ContainsKey(psKey))
                NumericValueList.Remove(psKey);
            NumericValueList.Add(psKey, plValue);
        }

        public long RestoreNumericValue(string psKey, long plDefaultValue = 0L)
        {
            long rslt = plDefaultValue;
            if (NumericValueList.ContainsKey(psKey))
            {
                rslt = NumericValueList[psKey];
            }

            return rslt;
        }


        public void SetBooleanValue(string psKey, bool pbValue)
        {
            if (BooleanValueList.ContainsKey(psKey))
                BooleanValueList.Remove(psKey);
            BooleanValueList.Add(psKey, pbValue);
        }

        public bool RestoreBooleanValue(string psKey, bool pbDefaultValue = false)
        {
            bool rslt = pbDefaultValue;
            if (BooleanValueList.ContainsKey(psKey))
            {
                rslt = BooleanValueList[psKey];
            }

            return rslt;
        }


        public void SetStringValue(string psKey, string psValue)
        {
            if (StringValueList.ContainsKey(psKey))
                StringValueList.Remove(psKey);
            StringValueList.Add(psKey, psValue);
        }

        public string RestoreStringValue(string psKey, string psDefaultValue = "")
        {
            string rslt = psDefaultValue;
            if (StringValueList.ContainsKey(psKey))
            {
                rslt = StringValueList[psKey];
            }

            return rslt;
        }

        /// <summary>
        /// Moves the file to the end of the list, so the newest entry is last and the oldest sits
        /// at index 0. Only files that exist on disk are added, and matching is exact and
        /// case-sensitive. Example: with the default limit of 10 and ten entries, adding a new file
        /// makes eleven, and the entry at index 0 is dropped.
        /// </summary>
        public void SetRecentFile(string psFilename, int plMaxFiles = 10)
        {
            if (File.Exists(psFilename))
            {
                // Walks backwards so that RemoveAt does not shift entries still waiting to be
                // checked.
                for (int i = RecentFileList.Count - 1; i >= 0; i += -1)
                {
                    if ((RecentFileList[i] ?? "") == (psFilename ?? ""))
                    {
                        RecentFileList.RemoveAt(i);
                    }
                }

                RecentFileList.Add(psFilename);

            }

            // Trimming runs even when the file does not exist, which also shortens a list that has
            // grown past a smaller plMaxFiles.
            while (RecentFileList.Count > plMaxFiles)
            {
                RecentFileList.RemoveAt(0);
            }
        }
    }
}
