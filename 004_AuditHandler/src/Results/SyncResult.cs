/*
 * Collects the outcome of a synchronisation job and renders it as a text log. For each of six
 * kinds of data (values, notes, external references, adaption flags, adaption nodes, time entries)
 * it keeps three lists: synced, skipped and warnings, all starting empty. SkippedCount and
 * WarningCount each sum one of those list families across the six kinds. BuildWarningLog writes a
 * German header with job and template details, then the synced counts, then one section per
 * warning kind that has entries.
 */
using System;
using System.Collections.Generic;
using AuditData;
using AuditData.TreeNodes;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Adaptions;
using auditDAO.Records;

namespace AuditHandler.Results
{
    public class SyncResult
    {
        public string JobSourceFilename;
        public string JobTargetFilename;
        public DateTime JobDate;
        public TemplatesRecord SourceTemplateRecord;
        public TemplatesRecord TargetTemplateRecord;

        public List<ItemResultInfo> SyncValues = new List<ItemResultInfo>();
        public List<ItemResultInfo> SkippedValues = new List<ItemResultInfo>();
        public List<ItemResultInfo> WarningValues = new List<ItemResultInfo>();

        public List<ItemResultInfo> SyncNotes = new List<ItemResultInfo>();
        public List<ItemResultInfo> SkippedNotes = new List<ItemResultInfo>();
        public List<ItemResultInfo> WarningNotes = new List<ItemResultInfo>();

        public List<ItemResultInfo> SyncExternalReferences = new List<ItemResultInfo>();
        public List<ItemResultInfo> SkippedExternalReferences = new List<ItemResultInfo>();
        public List<ItemResultInfo> WarningExternalReferences = new List<ItemResultInfo>();

        public List<ItemResultInfo> SyncAdaptionFlags = new List<ItemResultInfo>();
        public List<ItemResultInfo> SkippedAdaptionFlags = new List<ItemResultInfo>();
        public List<ItemResultInfo> WarningAdaptionFlags = new List<ItemResultInfo>();

        public List<ItemResultInfo> SyncAdaptionNodes = new List<ItemResultInfo>();
        public List<ItemResultInfo> SkippedAdaptionNodes = new List<ItemResultInfo>();
        public List<ItemResultInfo> WarningAdaptionNodes = new List<ItemResultInfo>();

        public List<TimeEntryRecordResultInfo> SyncTimeEntries = new List<TimeEntryRecordResultInfo>();
        public List<TimeEntryRecordResultInfo> SkippedTimeEntries = new List<TimeEntryRecordResultInfo>();
        public List<TimeEntryRecordResultInfo> WarningTimeEntries = new List<TimeEntryRecordResultInfo>();

        /// <summary>
        /// Adds up the six skipped lists; synced and warning entries play no part in this total.
        /// </summary>
        public int SkippedCount()
        {
            return (SkippedTimeEntries.Count +
                    SkippedAdaptionNodes.Count +
                    SkippedAdaptionFlags.Count +
                    SkippedExternalReferences.Count +
                    SkippedNotes.Count +
                    SkippedValues.Count);
        }

        /// <summary>
        /// Sums all six warning lists, time entries included. BuildWarningLog uses this total only
        /// to decide whether to print any warning sections at all.
        /// </summary>
        public int WarningCount()
        {
            return (WarningTimeEntries.Count +
                    WarningAdaptionNodes.Count +
                    WarningAdaptionFlags.Count +
                    WarningExternalReferences.Count +
                    WarningNotes.Count +
                    WarningValues.Count);
        }

        /// <summary>
        /// Builds the log with plain \n breaks and converts them to CRLF at the end. Both template
        /// records must be non-null before calling, because their Name, Identity and Version are
        /// dereferenced directly.
        /// </summary>
        public string BuildWarningLog()
        {
            string src = null;

            src = "";
            // Convert.ToString on a DateTime formats it with the current culture, so the header
            // text depends on the machine's regional settings.
            src = "Synchronisation vom " + Convert.ToString(this.JobDate);
            src += "\n";
            src += "\nDaten von: " + this.JobSourceFilename;
            src += "\nVorlage: " + this.SourceTemplateRecord.Name;
            src += "\nIdentität: " + this.SourceTemplateRecord.Identity;
            src += "\nVersion: " + this.SourceTemplateRecord.Version.ToString();
            src += "\n";
            src += "\nSynchronisiert nach: " + this.JobTargetFilename;
            src += "\nVorlage: " + this.TargetTemplateRecord.Name;
            src += "\nIdentität: " + this.TargetTemplateRecord.Identity;
            src += "\nVersion: " + this.TargetTemplateRecord.Version.ToString();
            // Separates the job header from the summary. Only five synced counts follow; the
            // time-entry lists are not printed anywhere in this log.
            src += "\n------------------------------------------------------------------------------------";
            src += "\nAktualisierte Werte: " + this.SyncValues.Count;
            src += "\nAktualisierte Notizen: " + this.SyncNotes.Count;
            src += "\nAktualisierte Ausblendungen: " + this.SyncAdaptionFlags.Count;
            src += "\nAktualisierte Abschnitte: " + this.SyncAdaptionNodes.Count;
            src += "\nAktualisierte Referenzen: " + this.SyncExternalReferences.Count;

            // A section appears only for a kind that has entries. Sections follow the order
            // values, adaption flags, adaption nodes, notes, external references. Time-entry
            // warnings add to WarningCount but get no section of their own.
            if (this.WarningCount() > 0)
            {
                if (this.WarningValues.Count > 0)
                {
                    src += "\n";
                    src += "\n--------------------------------------------------------";
                    src += "\nWarnungen bei Synchronisation von Werten";
                    src += "\n--------------------------------------------------------";

                    foreach (ItemResultInfo loInfo in this.WarningValues)
                    {
                        // Each entry line has the form key:name:message. For example, an item with
                        // key 42, name Price and message "not found" gives "42:Price:not found".
                        // Every entry therefore needs a non-null Item.
                        src += "\n" + loInfo.Item.Key.ToString() + ":" + loInfo.Item.Name + ":" + loInfo.Message;
                    }
                }
                if (this.WarningAdaptionFlags.Count > 0)
                {
                    src += "\n";
                    src += "\n--------------------------------------------------------";
                    src += "\nWarnungen bei Synchronisation von Ausblendungen";
                    src += "\n--------------------------------------------------------";

                    foreach (ItemResultInfo loInfo in this.WarningAdaptionFlags)
                    {
                        src += "\n" + loInfo.Item.Key.ToString() + ":" + loInfo.Item.Name + ":" + loInfo.Message;
                    }
                }
                if (this.WarningAdaptionNodes.Count > 0)
                {
                    src += "\n";
                    src += "\n--------------------------------------------------------";
                    src += "\nWarnungen bei Synchronisation von Abschnitten";
                    src += "\n--------------------------------------------------------";

                    foreach (ItemResultInfo loInfo in this.WarningAdaptionNodes)
                    {
                        src += "\n" + loInfo.Item.Key.ToString() + ":" + loInfo.Item.Name + ":" + loInfo.Message;
                    }
                }
                if (this.WarningNotes.Count > 0)
                {
                    src += "\n";
                    src += "\n--------------------------------------------------------";
                    src += "\nWarnungen bei Synchronisation von Notizen";
                    src += "\n--------------------------------------------------------";

                    foreach (ItemResultInfo loInfo in this.WarningNotes)
                    {
                        src += "\n" + loInfo.Item.Key.ToString() + ":" + loInfo.Item.Name + ":" + loInfo.Message;
                    } 
                }
                if (this.WarningExternalReferences.Count > 0)
                {
                    src += "\n";
                    src += "\n--------------------------------------------------------";
                    src += "\nWarnungen bei Synchronisation von externen Verweisen";
                    src += "\n--------------------------------------------------------";

                    foreach (ItemResultInfo loInfo in this.WarningExternalReferences)
                    {
                        src += "\n" + loInfo.Item.Key.ToString() + ":" + loInfo.Item.Name + ":" + loInfo.Message;
                    }
                }
            }

            // Converts every line break to CRLF in one pass. For example, "\nVorlage: X" becomes
            // "\r\nVorlage: X", which is why the appends above can use bare \n throughout.
            return src.Replace("\n", "\r\n");
        }
    }
}
