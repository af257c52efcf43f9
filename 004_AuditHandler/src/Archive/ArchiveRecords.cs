/*
 * Plain data holders for archived item states. The abstract base carries the item plus a
 * modification time and login string. Each of the five subclasses adds the payload of one kind of
 * archived change: an adaption list, a value with its flags and name, a note, a hide flag, or an
 * external reference with a name. There is no logic here; all fields are public and are set
 * directly by whoever fills them.
 */
using System;
using System.Collections.Generic;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Adaptions;

namespace AuditHandler.Archive
{
    public abstract class BaseArchiveRecord
    {
        public BaseItem Item;
        public DateTime ModifyDateTime;
        public string ModifyWinLogin;

        protected BaseArchiveRecord() { }
    }

    public class ArchiveAdaptionNodeRecord : BaseArchiveRecord
    {
        /// <summary>
        /// Starts as null rather than an empty list, so readers must check for null before
        /// iterating.
        /// </summary>
        public List<BaseAdaption> Adaptions = null;

        public ArchiveAdaptionNodeRecord() { }
    }

    public class ArchiveValueRecord : BaseArchiveRecord
    {
        public string Value;
        public bool IsOptional;
        public bool IsAssigned;
        public string Name;

        public ArchiveValueRecord() { }
    }

    public class ArchiveNoteRecord : BaseArchiveRecord
    {
        public string Note;

        public ArchiveNoteRecord() { }
    }

    public class ArchiveAdaptionFlagRecord : BaseArchiveRecord
    {
        public bool HideInDocument;

        public ArchiveAdaptionFlagRecord() { }
    }

    public class ArchiveExternalReferenceRecord : BaseArchiveRecord
    {
        public string URL;
        public string Name;

        public ArchiveExternalReferenceRecord() { }
    }
}
