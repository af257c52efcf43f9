using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;

namespace AuditHandler.Statistics
{
    /// <summary>
    /// Counters filled by AddItem over many items; the fields are public and only ever increase.
    /// </summary>
    public abstract class BaseStatistic
    {
        public int Items = 0;               //Simply count cause items are overall only on time in storage
        public int References = 0;          //Count all node refernces
        public int Notes = 0;               //Count node notes
        public int ExternalReferences = 0;  //Count external references     
        public int Adaptions = 0;           //Count node adaptions
        public int HidesInDocumentFlags = 0;//Count items which hide their data in document...

        public virtual void AddItem(BaseItem poItem)   //All for items....
        {
            Items++;   //Simply count cause items are overall only on time in storage
            // References add up, e.g. an item used by 3 nodes adds 3.
            References += poItem.NodesRefCount;          //Count all node refernces
            if (poItem.HasNote())               //Count node notes
            {
                Notes += poItem.GetNotesCount();
            }
            if (poItem.HasExternalReferences())  //Count external references     
            {
                ExternalReferences += poItem.GetExternalReferencesCount();
            }

            if (poItem.HasAdaptionFlags() && poItem.AdaptionFlags.HideInDocumentFlag) //Count items hidden in document
            {
                HidesInDocumentFlags += 1;
            }

            // Adaption paragraphs in deleted state are left out of the count.
            if (poItem is AdaptionParagraphItem myAdaption && myAdaption.DeletedState != true)  //Count node adaptions which are not deleted
            {
                Adaptions += 1;
            }
        }

    }

}
