/*
 * Collects the outcome of one data transfer job: the job date, the source and target file names
 * and template records, and a pair of lists (transferred and warning) for each of six kinds of
 * data. All lists start empty, so callers can add entries without null checks. WarningCount turns
 * the six warning lists into one total.
 */
using System;
using System.Collections.Generic;
using AuditData.TreeNodes;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Adaptions;
using auditDAO.Records;

namespace AuditHandler.Results
{
    public sealed class DataTransferResult
    {
        public DateTime JobDate;
        public string JobSourceFilename;
        public string JobTargetFilename;
        public TemplatesRecord SourceTemplateRecord;
        public TemplatesRecord TargetTemplateRecord;

        public List<ItemResultInfo> TransferedValues = new List<ItemResultInfo>();
        public List<ItemResultInfo> WarningValues = new List<ItemResultInfo>();
        public List<ItemResultInfo> TransferedNotes = new List<ItemResultInfo>();
        public List<ItemResultInfo> WarningNotes = new List<ItemResultInfo>();
        public List<ItemResultInfo> TransferedExternalReferences = new List<ItemResultInfo>();
        public List<ItemResultInfo> WarningExternalReferences = new List<ItemResultInfo>();
        public List<ItemResultInfo> TransferedAdaptionFlags = new List<ItemResultInfo>();
        public List<ItemResultInfo> WarningAdaptionFlags = new List<ItemResultInfo>();
        public List<ItemResultInfo> TransferedAdaptionNodes = new List<ItemResultInfo>();
        public List<ItemResultInfo> WarningAdaptionNodes = new List<ItemResultInfo>();
        /// <summary>
        /// Time entries are tracked by their record rather than by a datastore item, so these two
        /// lists use the record-based result type.
        /// </summary>
        public List<TimeEntryRecordResultInfo> TransferedTimeEntries = new List<TimeEntryRecordResultInfo>();
        public List<TimeEntryRecordResultInfo> WarningTimeEntries = new List<TimeEntryRecordResultInfo>();

        /// <summary>
        /// Only the warning lists are summed, so a job with nothing but successful transfers
        /// returns 0. For example, 3 warning values plus 1 warning note give 4.
        /// </summary>
        public int WarningCount()
        {
            return (this.WarningValues.Count +
                    this.WarningNotes.Count +
                    this.WarningAdaptionFlags.Count +
                    this.WarningExternalReferences.Count +
                    this.WarningAdaptionNodes.Count +
                    this.WarningTimeEntries.Count);
        }
    }
}
