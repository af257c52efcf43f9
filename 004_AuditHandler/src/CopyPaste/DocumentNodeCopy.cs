using System.Collections.Generic;
using AuditData.Handler;
using AuditData.Serializer;
using AuditData.DatastoreItems;

using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using ValbeTo;


namespace AuditHandler.CopyPaste
{
    /// <summary>
    /// Holds the class elements a document branch depends on, for pasting them along with the
    /// branch.
    /// </summary>
    public class DocumentNodeCopy : BaseNodeCopy
    {
        List<BaseClassElementNode> moDependedClassElements = new List<BaseClassElementNode>();
        //Constructor. Get the copies of the nodes in source tree
        public DocumentNodeCopy(BaseNode poNode)
        {
        }

        //First call from outside: User has pressed CTRL+V or data exchange
        public void Paste(ClassTree poTargetClassTree, BaseBranchNode poNodeForInserts,  bool pbKeepSourceIDs, bool pbSkipDuplicateIDs, bool pbIncludeDependedClassElements)
        {
            // Depended class elements are walked only when the caller asks for them.
            if (pbIncludeDependedClassElements == true)   //Check if we also need to copy class elements which are required by variable nodes...
            {
                foreach (BaseClassElementNode child_node in moDependedClassElements)
                {
                }
            }
        }
    }
}
