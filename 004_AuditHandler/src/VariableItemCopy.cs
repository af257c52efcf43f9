/*
 * Holds a class variable item reference, null at first, together with a source class path string
 * that starts empty.
 */
using AuditData.DatastoreItems.ClassElements;
using AuditData;

namespace AuditHandler
{
    public class VariableItemCopy
    {
        public BaseClassVariableItem VariableItemCopyField = null;
        public string SourceClassPath = "";
    }
}
