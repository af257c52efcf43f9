/*
 * Collects copies of class and document tree nodes in one list, wrapping each node in its copy
 * type; AddClassNode casts, so it expects a ClassNode.
 */
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using System.Collections.Generic;

namespace AuditHandler.CopyPaste
{
    public class CopyContainer
    {
        public List<BaseNodeCopy> CopyNodes = new List<BaseNodeCopy>();

        public void AddClassNode(BaseNode poNode)
        {
            CopyNodes.Add(new ClassNodeCopy((ClassNode)poNode));
        }

        public void AddDocumentNode(BaseNode poNode)
        {
            CopyNodes.Add(new DocumentNodeCopy(poNode));
        }

    }

    public abstract class BaseNodeCopy
    {
    }

}
