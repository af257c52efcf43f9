/*
 * Marks a page break in an adaption list and adds nothing beyond the inherited Style.
 */
using System;

namespace AuditData.DatastoreItems.Adaptions
{
    [Serializable()]
    public sealed class PagebreakAdaption : BaseDocumentAdaption
    {
        public PagebreakAdaption()
        {
        }
    }
}
