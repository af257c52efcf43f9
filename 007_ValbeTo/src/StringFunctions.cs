/*
 * Static helpers that turn numbers into short readable text and trim or adjust strings.
 * ToTimeNotation picks a unit for a duration in seconds, and ToLog10Notation scales a value by
 * powers of a thousand and picks a suffix from caller-supplied arrays. The remaining methods strip
 * menu ampersands, append a trailing backslash, cut characters from either end, or shorten text to
 * a preview. The methods share no state and can be called in any order.
 */
using System;
using System.Linq;

namespace ValbeTo
{
	public class StringFunctions
	{
        /// <summary>
        /// Checks the large units first (days, hours, minutes) and then the sub-second ones from
        /// the smallest up, so each branch only sees values the earlier ones let through; e.g. 90
        /// gives 1.5 Min. and 0.0000005 gives 500 ns. Negative input lands in the ns branch. Number
        /// formatting follows the current culture.
        /// </summary>
        public static string ToTimeNotation(decimal seconds)
        {
            if (seconds >= (decimal)24 * (decimal)60 * (decimal)60)
            {
                // 86400 seconds per day: 129600 gives 1.5 Tage.
                return Math.Round(((decimal)seconds / (decimal)60 / (decimal)60 / (decimal)24), 2).ToString().ToString() + " Tage";
            }
            else if (seconds >= (decimal)60 * (decimal)60)
            {
                return Math.Round(((decimal)seconds / (decimal)60 / (decimal)60), 2).ToString().ToString() + " Std.";
            }
            else if (seconds >= 60)
            {
                return Math.Round(((decimal)seconds / (decimal)60), 2).ToString().ToString() + " Min.";
            }
            else if (seconds < (decimal)(1d / 1000) / 1000)
            {
                return Math.Round(((decimal)seconds * 1000 * 1000 * 1000), 0).ToString().ToString() + " ns";
            }
            else if (seconds < (decimal)1d / 1000)
            {
                return Math.Round(((decimal)seconds * 1000 * 1000), 0).ToString().ToString() + " μs";
            }
            else if (seconds < 1)
            {
                return Math.Round(((decimal)seconds * 1000), 0).ToString().ToString() + " ms";
            }
            else if (seconds < 60)
            {
                // Only values from 1 up to below 60 reach here, rounded to two decimals, e.g.
                // 12.3456 gives 12.35 s.
                return Math.Round(((decimal)seconds), 2).ToString().ToString() + " s";
            }
            return seconds.ToString();
        }

        /// <summary>
        /// Gibt die übergebene Dezimalzahl in Log10-Notation zurück.
        /// </summary>
        /// <param name="d"></param>
        /// <returns></returns>
        public static string ToLog10Notation(decimal d, string[] NotationsSmallerThanUnit, string[] NotationsBiggerThanUnit)
        {
            // The exponent comes from the magnitude, so the sign of d only survives in the scaled
            // value below; for zero the log is negative infinity, but neither branch uses it.
            double log = Math.Log10((double)Math.Abs(d));
            if (Math.Abs(d) >= decimal.One)
            {
                // Floor of the log is the decimal exponent: 12345 gives log 4.09, exponent 4 and
                // index 1, so the result is 12.345 followed by NotationsBiggerThanUnit[1].
                int i_log = (int)Math.Round(Math.Floor(log));
                // Caps the exponent at the largest suffix the array holds: with three entries the
                // cap is 6, so 1e9 prints as 1000 with the third suffix.
                if (i_log > ((NotationsBiggerThanUnit.Length - 1) * 3))
                {
                    i_log = ((NotationsBiggerThanUnit.Length - 1) * 3);
                }
                int i_notation = (int)Math.Round(Math.Floor((double)i_log / 3.0));
                switch (i_log)
                {
                    // Exponents 0 to 2 print d unchanged with no suffix, so
                    // NotationsBiggerThanUnit[0] is never appended.
                    case 0:
                    case 1:
                    case 2:
                    return d.ToString();
                    case 3:
                    case 4:
                    case 5:
                    return ((double)d / 1000.0).ToString() + NotationsBiggerThanUnit[i_notation];
                    case 6:
                    case 7:
                    case 8:
                    return ((double)d / 1000000.0).ToString() + NotationsBiggerThanUnit[i_notation];
                    case 9:
                    case 10:
                    case 11:
                    return ((double)d / 1000000000.0).ToString() + NotationsBiggerThanUnit[i_notation];
                    case 12:
                    case 13:
                    case 14:
                    return ((double)d / 1000000000000.0).ToString() + NotationsBiggerThanUnit[i_notation];
                    case 15:
                    case 16:
                    case 17:
                    return ((double)d / 1000000000000000.0).ToString() + NotationsBiggerThanUnit[i_notation];
                    case 18:
                    case 19:
                    case 20:
                    return ((double)d / 1000000000000000000.0).ToString() + NotationsBiggerThanUnit[i_notation];
                    case 21:
                    case 22:
                    case 23:
                    return ((double)d / 1000000000000000000000.0).ToString() + NotationsBiggerThanUnit[i_notation];
                    default:
                    return ((double)d / 1000000000000000000000000.0).ToString() + NotationsBiggerThanUnit[i_notation];
                }
            }
            else if (Math.Abs(d) > decimal.Zero)
            {
                // For 0.0042 the log is about -2.38, floor gives -3 and the index is 1, so the
                // result is 4.2 with NotationsSmallerThanUnit[1]; 0.05 gives exponent -2 and 50
                // with the same suffix.
                int i_log = (int)Math.Round(Math.Floor(log));
                if (Math.Abs(i_log) > ((NotationsSmallerThanUnit.Length - 1) * 3))
                {
                    i_log = ((NotationsSmallerThanUnit.Length - 1) * 3) * -1;
                }
                // Floor of a negative third rounds away from zero, so exponents -1 to -3 share
                // index 1 and -4 to -6 share index 2.
                int i_notation = (int)Math.Round(Math.Floor((double)i_log / 3.0)) * -1;
                switch (i_log)
                {
                    case -3:
                    case -2:
                    case -1:
                    return ((double)d * 1000.0).ToString() + NotationsSmallerThanUnit[i_notation];
                    case -6:
                    case -5:
                    case -4:
                    return ((double)d * 1000000.0).ToString() + NotationsSmallerThanUnit[i_notation];
                    case -9:
                    case -8:
                    case -7:
                    return ((double)d * 1000000000.0).ToString() + NotationsSmallerThanUnit[i_notation];
                    case -12:
                    case -11:
                    case -10:
                    return ((double)d * 1000000000000.0).ToString() + NotationsSmallerThanUnit[i_notation];
                    case -15:
                    case -14:
                    case -13:
                    return ((double)d * 1000000000000000.0).ToString() + NotationsSmallerThanUnit[i_notation];
                    case -18:
                    case -17:
                    case -16:
                    return ((double)d * 1000000000000000000.0).ToString() + NotationsSmallerThanUnit[i_notation];
                    case -21:
                    case -20:
                    case -19:
                    return ((double)d * 1000000000000000000000.0).ToString() + NotationsSmallerThanUnit[i_notation];
                    default:
                    return ((double)d * 1000000000000000000000000.0).ToString() + NotationsSmallerThanUnit[i_notation];
                }
            }
            return "0";
        }

        /// <summary>
        /// Ersetze tatsächlichen Text von Text mit Shortcuts (&&Hallo === Hallo)
        /// </summary>
        /// <param name="psTextFromControl"></param>
        /// <returns></returns>
        public static string ShortcutText2Text(string psTextFromControl)
        {
            // Doubled ampersands are parked as %% while single ones are dropped, then turned back
            // into one; "Save && &Exit" becomes "Save & Exit". A %% already in the text also ends
            // up as a single &.
            return psTextFromControl.Replace("&&", "%%").Replace("&", "").Replace("%%", "&");
        }


        /// <summary>
        /// Ergänzt den übergebenen Pfad um einen abschließenden Backslash, wenn nicht bereits vorhanden.
        /// </summary>
        /// <param name="prsDirectory"></param>
        public static void checkBackslash(ref string prsDirectory)
        {
            // Changes the caller's variable in place; an empty string becomes a lone backslash.
            if (!prsDirectory.EndsWith("\\")) prsDirectory = prsDirectory + "\\";
        }

        /// <summary>
        /// Entferne nn - Strings from left
        /// strLookIn - String Where function is look in
        /// lngChars - Number of character need to remove
        /// </summary>
        /// <returns></returns>
        public static string Strings_RemoveFirstChar(string strLookIn, long lngChars = 1)
        {
            // Remove string
            if (strLookIn.Length == 0) return "";
            else if (strLookIn.Length < lngChars) lngChars = strLookIn.Length;
            // The count is clamped to the length, so asking for more characters than exist returns
            // an empty string; "abcdef" with 2 gives "cdef".
            return strLookIn.Substring((int)lngChars);

        }
        /// <summary>
        /// Funktion: Entfernt n-Bytes von rechts aus einem String
        /// </summary>
        /// <param name="strLookIn">String auf dem die Funktion arbeited</param>
        /// <param name="lngChars">Anzahl der Zeichen</param>
        /// <returns></returns>
        public static string Strings_RemoveLastChar(string strLookIn, long lngChars = 1)
        {
            if (strLookIn.Length == 0) return "";
            else if (strLookIn.Length < lngChars) lngChars = strLookIn.Length;
            // Same clamping from the right: "abcdef" with 2 gives "abcd".
            return strLookIn.Substring(0, strLookIn.Length - (int)lngChars);
        }

        /// <summary>
        /// Gibt einen Text gekürzt zurück. z.B. für eine Vorschau
        /// </summary>
        /// <param name="MaxChars"></param>
        /// <param name="MaxLines"></param>
        /// <param name="SkipEmptyLines"></param>
        /// <returns></returns>
        public static string TextCrop(string psTextToCrop, int MaxChars = 100, int MaxLines = 6, bool SkipEmptyLines = true)
        {
            if (psTextToCrop == null) return "";

            string retval = null;
            retval = "";
            bool crop = false;

            string stmp;
            if (psTextToCrop != null && psTextToCrop.Length > MaxChars)
            {
                // Cuts by characters before lines are counted, so the line limit applies only to
                // what survives this cut.
                stmp = psTextToCrop.Substring(0, MaxChars);
                crop = true;
            }
            else
            {
                stmp = psTextToCrop;
            }

            if (SkipEmptyLines)
            {
                // A single pass: three line feeds in a row become two, and blank lines written as
                // \r\n\r\n are not touched.
                stmp = stmp.Replace("\n\n", "\n");
                // Strips leading and trailing line feeds, then carriage returns, then line feeds
                // again.
                stmp = stmp.Trim(Convert.ToChar("\n")).Trim(Convert.ToChar("\r")).Trim(Convert.ToChar("\n"));
            }

            string[] prompt_lines = stmp.Split(Convert.ToChar("\n"));
            // With more lines than MaxLines, the first MaxLines each get a trailing line feed, so
            // the ellipsis follows on its own line; e.g. 8 lines with MaxLines 6 keep 6.
            if (prompt_lines.Count() > MaxLines)
            {
                for (int i = 0; i <= (MaxLines - 1); i++)
                {
                    retval = retval + prompt_lines[i].Trim(Convert.ToChar("\n")) + "\n";
                }
                crop = true;
            }
            else
            {
                retval = stmp;
            }

            if (crop)
            {
                // Appended whenever the text was cut by characters or by lines.
                retval += "...";
            }

            return retval;
        }

    }

}
