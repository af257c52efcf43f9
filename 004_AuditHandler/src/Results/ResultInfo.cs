/*
 * Result entries that pair a message with what it refers to: either a datastore item or a
 * time-entry record. The XmlInclude attributes on the abstract base let XmlSerializer handle both
 * subclasses when they are serialized through the base type. The parameterless constructors let
 * the serializer recreate instances.
 */
using System;
using System.Xml.Serialization;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;

namespace AuditHandler.Results
{
    [Serializable()]
    [XmlInclude(typeof(ItemResultInfo))]
    [XmlInclude(typeof(TimeEntryRecordResultInfo))]
    public abstract class BaseResultInfo
    {
        public string Message;

        public BaseResultInfo() { }

        public BaseResultInfo(string psMessage)
        {
            Message = psMessage;
        }
    }

    [Serializable()]
    public sealed class ItemResultInfo : BaseResultInfo
    {
        public BaseItem Item = null;

        public ItemResultInfo() { }
        /// <summary>
        /// The message defaults to an empty string, so an item can be recorded without any
        /// explanation.
        /// </summary>
        public ItemResultInfo(BaseItem poItem, string psMessage = "") : base(psMessage)
        {
            Item = poItem;
        }
    }

    [Serializable()]
    public sealed class TimeEntryRecordResultInfo : BaseResultInfo
    {
        public auditDAO.Records.TimeEntriesRecord Record = null;

        public TimeEntryRecordResultInfo() { }

        /// <summary>
        /// Unlike the item variant, the message has no default and must always be passed.
        /// </summary>
        public TimeEntryRecordResultInfo(auditDAO.Records.TimeEntriesRecord poTERecord, string psMessage) : base(psMessage)
        {
            Record = poTERecord;
        }
    }
}
