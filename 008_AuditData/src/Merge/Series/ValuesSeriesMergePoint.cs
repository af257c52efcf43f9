/*
 * Describes one starting point that a values series can be filled from: the class node's key, path
 * and description, and counts that ValuesSeries computes for the subtree below it.
 */
using System;
using System.Xml.Serialization;

using System.Windows.Forms;

using ValbeTo;
using AuditData;
using AuditData.Handler;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.Merge;
using AuditData.Merge.Actions;
using AuditData.Serializer;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;


using auditDAO;
using auditDAO.Records;

namespace AuditData.Merge.Series
{
    [Serializable]
    public sealed class ValuesSeriesMergePoint : BaseSeriesMergePoint
    {

        /// <summary>
        /// Key that FindMergePointNode uses to find the start node again when a series is filled
        /// from this point.
        /// </summary>
        public Guid ClassNodeKey;
        public string ClassPath;
        public string ClassDescription;
        public int SubclassCounter;
        public int VariableCounter;
        public int AssignedCounter;
        public int RepetitionAnswersCounter;
    }
}
