/*
 * Keeps values keyed by an MD5 hash string, each with the time it was last set. The whole set is
 * written to and rebuilt from a pipe-separated text file.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace TorroBex
{
	public class DefaultValueHandler
	{

		Dictionary<string, Tuple<DateTime, string>> Defaults = new Dictionary<string, Tuple<DateTime, string>>();

		public void SaveToFile(string psPath, int MaxCapacity = 4000)
		{
			StreamWriter oLogWriter = null;
			FileStream oLogFile = null;

			#region Datei löschen und  neu anlegen
			oLogFile = new FileStream(psPath, FileMode.Create, FileAccess.Write,FileShare.ReadWrite);
			oLogWriter = new StreamWriter(oLogFile);



			#endregion

			// Sorted oldest first by timestamp; the loop walks from the end, so lines come out
			// newest first. With 5000 entries and the default MaxCapacity of 4000, the 1000 oldest
			// are left out.
			List<KeyValuePair<string, Tuple<DateTime, string>>> sorted = Defaults.ToList();
			sorted.Sort(delegate(KeyValuePair<string, Tuple<DateTime, string>> x, KeyValuePair<string, Tuple<DateTime, string>> y)
			    {
				    return x.Value.Item1.CompareTo(y.Value.Item1);
			    });


			int index = 0;
			for (int i = sorted.Count - 1; i >= 0; i--)
			{
				// Dates use the de-DE general pattern, which keeps whole seconds only, and
				// LoadFromFile parses them with the same culture.
				oLogWriter.WriteLine(sorted[i].Key + "|" + sorted[i].Value.Item1.ToString(new System.Globalization.CultureInfo("de-DE")) + "|" + sorted[i].Value.Item2);

				index++;

				if (index >= MaxCapacity)
					break;

			}

			oLogWriter.Close();
			oLogFile.Close();
		}
		public void LoadFromFile(string psPath)
		{
			Defaults = new Dictionary<string, Tuple<DateTime, string>>();
			StreamReader oLogReader = null;
			FileStream oLogFile = null;

			//Datei Öffnen
			oLogFile = new FileStream(psPath, FileMode.Open, FileAccess.Read, FileShare.Read);
			oLogReader = new StreamReader(oLogFile);

			string lsDefaultText = null;
			while (!oLogReader.EndOfStream)
			{
				lsDefaultText = oLogReader.ReadLine();
				try
				{
					var entryparts = lsDefaultText.Split('|');
					// A value containing '|' splits into more parts and is skipped. A bad date or
					// an already loaded key throws into the empty catch, so the first, newest line
					// for a key wins.
					if (entryparts.Length == 3)
						Defaults.Add(entryparts[0], new Tuple<System.DateTime, string>(DateTime.Parse(entryparts[1], new System.Globalization.CultureInfo("de-DE")), entryparts[2]));
				}
				catch (Exception)
				{


				}
			}

			oLogReader.Close();
			oLogFile.Close();
		}



		public string GetDefault(ValbeTo.MD5Hash md5)
		{
			if (Defaults != null)
			{
				Tuple<DateTime, string> val = null;
				if (Defaults.TryGetValue(md5.Value, out val))
					return val.Item2;
			}
			return null;
		}

		public void SetDefault(ValbeTo.MD5Hash md5, string psValue)
		{
			if (GetDefault(md5) != null)
				Defaults.Remove(md5.Value);
			// A null or empty value only removes the entry. Any other value gets a fresh
			// timestamp, which puts it first in the next save.
			if (psValue != null && psValue != "")
				Defaults.Add(md5.Value, new Tuple<DateTime, string>(DateTime.Now, psValue));
		}


	}
}
