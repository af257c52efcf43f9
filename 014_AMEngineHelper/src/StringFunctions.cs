using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace AMEngine.Helper
{
    public class StringFunctions
    {
        /// <summary>
        /// The number to append to psName so that it differs from every name in poNames: 0 when
        /// psName itself is free, else the smallest n from 1 whose "psName (n)" (or "psName n"
        /// without parentheses) is free. The dialogs add " (n)" to their default name when n > 0.
        /// </summary>
        public static int GetNextFileNumber(List<string> poNames, string psName, bool pbIncludeParentheses)
        {
            if (!poNames.Contains(psName)) return 0;
            int liNumber = 1;
            while (poNames.Contains(pbIncludeParentheses ? psName + " (" + liNumber + ")" : psName + " " + liNumber))
            {
                liNumber++;
            }
            return liNumber;
        }

        /// <summary>
        /// XML of the object, as the dataset files hold it.
        /// </summary>
        public static string ObjectToString(object poObjectToSerialize)
        {
            return ValbeTo.XMLFunctions.ObjectToString(poObjectToSerialize);
        }

        /// <summary>
        /// The object of the given type read from its XML; null for an empty text.
        /// </summary>
        public static object StringToObject(string psSerializedObject, Type poObjectType)
        {
            return ValbeTo.XMLFunctions.StringToObject(psSerializedObject, poObjectType);
        }
    }

    public static class StringExtensions
    {
        /// <summary>
        /// The text with every character that a file name may not hold replaced by pcReplacement.
        /// Besides the characters this system forbids, the Windows ones count too, since the names
        /// are also used on the service's folders.
        /// </summary>
        public static string CleanInvalidFilenameChars(this string psFilename, char pcReplacement)
        {
            char[] laInvalid = Path.GetInvalidFileNameChars().Union("\\/:*?\"<>|".ToCharArray()).ToArray();
            char[] laChars = psFilename.ToCharArray();
            for (int i = 0; i < laChars.Length; i++)
            {
                if (laInvalid.Contains(laChars[i])) laChars[i] = pcReplacement;
            }
            return new string(laChars);
        }

        /// <summary>
        /// The text in bold, as RTF.
        /// </summary>
        public static string ToBold(this string psText)
        {
            return "\\b " + psText + "\\b0 ";
        }

        /// <summary>
        /// An RTF document of the RTF text (with its control words such as ToBold's): characters
        /// beyond ASCII are written as RTF Unicode characters.
        /// </summary>
        public static string ToRtf(this string psRtfText)
        {
            System.Text.StringBuilder loRtf = new System.Text.StringBuilder("{\\rtf1\\ansi\\deff0 ");
            foreach (char lcChar in psRtfText)
            {
                if (lcChar > 127) loRtf.Append("\\u" + (short)lcChar + "?");
                else loRtf.Append(lcChar);
            }
            return loRtf.Append("}").ToString();
        }
    }

    /// <summary>
    /// Cell alignments of the grids: right for numbers, centre for marks.
    /// </summary>
    public static class Grid
    {
        public const DevComponents.DotNetBar.SuperGrid.Style.Alignment R = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleRight;
        public const DevComponents.DotNetBar.SuperGrid.Style.Alignment C = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter;
    }
}
