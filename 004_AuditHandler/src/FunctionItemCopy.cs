/*
 * Holds a class function item reference, null at first, together with a source class path string
 * that starts empty.
 */
using AuditData.DatastoreItems.ClassElements;
using AuditData;

namespace AuditHandler
{
    public class FunctionItemCopy
    {
        public BaseClassFunctionItem FunctionItemCopyField = null;
        public string SourceClassPath = "";
    }
}
