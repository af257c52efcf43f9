/*
 * Seals, verifies and removes the integrity seal of a container file through ZipIntegrity, opening
 * the file with ContainerStructure.Open each time and passing the same static key. The public
 * methods run CheckFile first, so a blank name or a missing file throws before any archive opens.
 * CreateUnsealedCopy hands back a path that the caller later passes, together with the original,
 * to DeleteUnsealedCopy.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using AEZip;
using NLog;

namespace AuditHandler
{
    public static class ContainerIntegrity
    {
        private static Logger moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Sealing and verifying both read this field, so the two always use the same key.
        /// </summary>
        private static readonly byte[] IntegrityKey = Convert.FromBase64String("AAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAA=");

        public static void SealContainerFile(string psFQFilename, string psSealedBy)
        {
            CheckFile(psFQFilename);
            moLogger.Info("Integritätssiegel erstellen für '{0}'", psFQFilename);
            using (var loZip = ContainerStructure.Open(psFQFilename, ""))
            {
                ZipIntegrity.Seal(loZip, IntegrityKey, psSealedBy);
            }
        }

        public static IntegrityResult CheckContainerFile(string psFQFilename)
        {
            CheckFile(psFQFilename);
            using (var loZip = ContainerStructure.Open(psFQFilename, ""))
            {
                //Container without seal and a structure version lower than 1.8 was written before seals: its version
                //is read from the unsealed content itself, so it is reported as unsealed and not as valid
                if (!ZipIntegrity.HasSeal(loZip))
                {
                    var loMetaData = Container.ExtractMetaData(loZip);
                    // Missing metadata or a null version counts as 0, so such a container is
                    // reported as SealMissing. An unsealed container of version 1.8 or higher
                    // falls through to Verify, which decides its status.
                    var dStructureVersion = loMetaData?.StructureVersion ?? 0;
                    if (dStructureVersion < 1.8)
                        return IntegrityResult.Create(IntegrityStatus.SealMissing, "Kein Integritätssiegel vorhanden.");
                }

                var loResult = ZipIntegrity.Verify(loZip, IntegrityKey);
                moLogger.Info("Integritätsprüfung '{0}': {1} {2}", psFQFilename, loResult.Status, loResult.Reason);
                return loResult;
            }
        }

        public static bool HasSeal(string psFQFilename)
        {
            CheckFile(psFQFilename);
            using (var loZip = ContainerStructure.Open(psFQFilename, ""))
            {
                return ZipIntegrity.HasSeal(loZip);
            }
        }

        public static void RemoveSealFromFile(string psFQFilename)
        {
            CheckFile(psFQFilename);
            using (var loZip = ContainerStructure.Open(psFQFilename, ""))
            {
                if (ZipIntegrity.HasSeal(loZip))
                {
                    moLogger.Info("Integritätssiegel entfernen aus '{0}'", psFQFilename);
                    ZipIntegrity.RemoveSeal(loZip);
                }
            }
        }

        public static string CreateUnsealedCopy(string psFQFilename)
        {
            // Returns the original path unchanged when there is no seal, so callers can pass the
            // result to DeleteUnsealedCopy without checking which case occurred.
            if (!HasSeal(psFQFilename))
                return psFQFilename;

            // A new folder per call, named AEUnsealed_ plus 32 hex digits, lets the copy keep the
            // original file name without clashing; DeleteUnsealedCopy checks this prefix before
            // removing the folder.
            var sTempDir = Path.Combine(Path.GetTempPath(), "AEUnsealed_" + Guid.NewGuid().ToString("N"));
            var sCopy = Path.Combine(sTempDir, Path.GetFileName(psFQFilename));
            try
            {
                Directory.CreateDirectory(sTempDir);
                File.Copy(psFQFilename, sCopy, false);
                // Clears attributes such as read-only carried over by the copy, so the seal can
                // then be removed from it.
                File.SetAttributes(sCopy, FileAttributes.Normal);
                RemoveSealFromFile(sCopy);
                return sCopy;
            }
            catch
            {
                // On any failure, removes the partial copy and its folder, then rethrows the
                // original exception.
                DeleteUnsealedCopy(psFQFilename, sCopy);
                throw;
            }
        }

        public static void DeleteUnsealedCopy(string psFQOriginal, string psFQCopy)
        {
            // Nothing is deleted when no copy path is given, or when the copy resolves to the
            // original (compared ignoring case), which is what CreateUnsealedCopy returns for an
            // unsealed file.
            if (string.IsNullOrWhiteSpace(psFQCopy)
                || string.Equals(Path.GetFullPath(psFQOriginal), Path.GetFullPath(psFQCopy), StringComparison.OrdinalIgnoreCase))
            {
                return;
            }

            try
            {
                if (File.Exists(psFQCopy))
                    File.Delete(psFQCopy);

                var sCopyDir = Path.GetDirectoryName(psFQCopy);
                // The folder and all its contents are deleted only when its name has the
                // AEUnsealed_ prefix, so a copy placed in any other directory leaves that
                // directory alone.
                if (!string.IsNullOrEmpty(sCopyDir)
                    && Path.GetFileName(sCopyDir).StartsWith("AEUnsealed_", StringComparison.Ordinal)
                    && Directory.Exists(sCopyDir))
                {
                    Directory.Delete(sCopyDir, true);
                }
            }
            catch (Exception ex)
            {
                // Cleanup failures are logged and swallowed, so they never replace the exception
                // rethrown by CreateUnsealedCopy.
                moLogger.Warn(ex, "Temporäre Kopie ohne Siegel konnte nicht gelöscht werden: '{0}'", psFQCopy);
            }
        }

        private static void CheckFile(string psFQFilename)
        {
            if (string.IsNullOrWhiteSpace(psFQFilename))
                throw new ArgumentException("Es wurde keine Containerdatei angegeben.", "psFQFilename");
            if (!File.Exists(psFQFilename))
                throw new FileNotFoundException("Die Containerdatei wurde nicht gefunden.", psFQFilename);
        }
    }
}
