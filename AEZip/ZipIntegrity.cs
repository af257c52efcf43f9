/*
 * Seal hashes every file entry except the seal itself and writes those hashes, the sealer and the
 * UTC time into one XML entry, signed with an HMAC over those fields. Verify reads the seal back
 * and recomputes the HMAC to be sure the list is genuine. Only after that does it compare the list
 * with fresh hashes of the entries. Both sides build an ordinally sorted dictionary, so ComputeMac
 * sees the entries in the same order at sealing and at verifying.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;

namespace AEZip
{
    /// <summary>
    /// Integrity seal of a zip file: one entry that lists the SHA-256 of every other file entry, who sealed it
    /// and when, and an HMAC-SHA256 over that list made with the caller's key. Verify names the entries changed,
    /// added or removed since sealing.
    /// </summary>
    public static class ZipIntegrity
    {
        public const string SealEntryName = "META-INF/IntegritySeal.xml";

        /// <summary>
        /// Sealing again replaces the old seal, since AddEntryBytes overwrites an entry of the same
        /// name and HashEntries skips the seal. A null psSealedBy becomes "" in both the attribute
        /// and the MAC.
        /// </summary>
        public static void Seal(BaseZipFile poZip, byte[] pbKey, string psSealedBy)
        {
            var loHashes = HashEntries(poZip);
            // Stored as text and fed to the MAC as that same text, so Verify needs no date
            // parsing.
            string sSealedAt = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture);
            var loSeal = new XElement("IntegritySeal",
                new XAttribute("SealedBy", psSealedBy ?? ""),
                new XAttribute("SealedAt", sSealedAt),
                loHashes.Select(h => new XElement("Entry", new XAttribute("Name", h.Key), new XAttribute("Hash", h.Value))),
                new XElement("Mac", ComputeMac(pbKey, psSealedBy ?? "", sSealedAt, loHashes)));
            poZip.AddEntryBytes(SealEntryName, DateTime.Now, Encoding.UTF8.GetBytes(loSeal.ToString()));
        }

        public static bool HasSeal(BaseZipFile poZip)
        {
            return poZip.EntryExists(SealEntryName);
        }

        public static IntegrityResult Verify(BaseZipFile poZip, byte[] pbKey)
        {
            if (!HasSeal(poZip))
                return IntegrityResult.Create(IntegrityStatus.SealMissing, "Kein Integritätssiegel vorhanden.");

            string sSealedBy, sSealedAt, sMac;
            // Ordinal keys keep the entries in the order Seal hashed them; a repeated Name keeps
            // its last hash.
            var loSealed = new SortedDictionary<string, string>(StringComparer.Ordinal);
            try
            {
                XElement loSeal = XElement.Parse(poZip.ExtractEntryString(SealEntryName));
                sSealedBy = (string)loSeal.Attribute("SealedBy");
                sSealedAt = (string)loSeal.Attribute("SealedAt");
                sMac = (string)loSeal.Element("Mac");
                foreach (XElement e in loSeal.Elements("Entry"))
                    loSealed[(string)e.Attribute("Name")] = (string)e.Attribute("Hash");
                if (sSealedBy == null || sSealedAt == null || sMac == null)
                    return IntegrityResult.Create(IntegrityStatus.SealDamaged, "Das Integritätssiegel ist unvollständig.");
            }
            catch (Exception ex)
            {
                // A missing seal entry, bad XML, or an Entry element without a Name all end here
                // as SealDamaged.
                return IntegrityResult.Create(IntegrityStatus.SealDamaged, "Das Integritätssiegel ist nicht lesbar: " + ex.Message);
            }

            // The MAC is checked before the entries, so a list edited without the key is never
            // used as the reference.
            if (sMac != ComputeMac(pbKey, sSealedBy, sSealedAt, loSealed))
                return IntegrityResult.Create(IntegrityStatus.SealDamaged, "Das Integritätssiegel passt nicht zu seinem Inhalt oder Schlüssel.");

            var loCurrent = HashEntries(poZip);
            var loAffected = new List<string>();
            // E.g. sealed {a, b}, with a now holding new bytes and c added, gives "a (geändert), b
            // (entfernt), c (hinzugefügt)": sealed names come first, then new ones.
            foreach (var h in loSealed)
            {
                if (!loCurrent.TryGetValue(h.Key, out string sHash)) loAffected.Add(h.Key + " (entfernt)");
                else if (sHash != h.Value) loAffected.Add(h.Key + " (geändert)");
            }
            foreach (var h in loCurrent)
            {
                if (!loSealed.ContainsKey(h.Key)) loAffected.Add(h.Key + " (hinzugefügt)");
            }
            if (loAffected.Count > 0)
                return IntegrityResult.Create(IntegrityStatus.SealInvalid, string.Join(", ", loAffected));

            return IntegrityResult.Create(IntegrityStatus.Valid, "");
        }

        public static void RemoveSeal(BaseZipFile poZip)
        {
            // With the DotNetZip engine this throws when the zip has no seal, so check HasSeal
            // first.
            poZip.DeleteEntry(SealEntryName);
        }

        private static SortedDictionary<string, string> HashEntries(BaseZipFile poZip)
        {
            var loHashes = new SortedDictionary<string, string>(StringComparer.Ordinal);
            using (var loSha = SHA256.Create())
            {
                foreach (string sName in poZip.GetFileEntryNames())
                {
                    // Keys are ordinal and case-sensitive, yet the seal is skipped regardless of
                    // case; each entry is read whole into memory.
                    if (sName.Equals(SealEntryName, StringComparison.OrdinalIgnoreCase)) continue;
                    loHashes[sName] = Convert.ToBase64String(loSha.ComputeHash(poZip.ExtractEntryBytes(sName)));
                }
            }
            return loHashes;
        }

        private static string ComputeMac(byte[] pbKey, string psSealedBy, string psSealedAt, IDictionary<string, string> poHashes)
        {
            var sb = new StringBuilder();
            // The signed text is, e.g., "x\n<time>\na\t<hash>\nb\t<hash>\n" for sealer x and
            // entries a and b.
            sb.Append(psSealedBy).Append('\n').Append(psSealedAt).Append('\n');
            foreach (var h in poHashes) sb.Append(h.Key).Append('\t').Append(h.Value).Append('\n');
            using (var loHmac = new HMACSHA256(pbKey))
            {
                return Convert.ToBase64String(loHmac.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString())));
            }
        }
    }
}
