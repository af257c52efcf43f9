using System;
using System.Collections.Generic;
using AuditData.Handler;
using System.Xml.Serialization;
using ValbeTo;
using AuditData.Merge.Actions;

namespace AuditData.Merge.Series
{
    /// <summary>
    /// Every concrete series must be listed here so the XML serializer can read and write packages
    /// typed as BaseSeries.
    /// </summary>
    [XmlInclude(typeof(ValuesSeries))]
    [XmlInclude(typeof(PermissionsSeries))]
    [XmlInclude(typeof(NotesSeries))]
    [XmlInclude(typeof(AdaptionNodeSeries))]
    [XmlInclude(typeof(AdaptionFlagSeries))]
    [XmlInclude(typeof(ExternalReferencesSeries))]
    [XmlInclude(typeof(PredictedEffortSeries))]
    public abstract class BaseSeries : object
    {
        public string Description;
        public string Name;
        public auditDAO.Records.TemplatesRecord TemplateRecord;
        /// <summary>
        /// ExportDateTime defaults to the time the object is created, so deserialized values
        /// overwrite it.
        /// </summary>
        public string ExportWinUser = "";
        public DateTime ExportDateTime = DateTime.Now;
        public List<BaseAction> Actions = new List<BaseAction>();

        #region "Constructors"
        protected BaseSeries()
        {}
        #endregion

        /// <summary>
        /// Applies the actions to the target template and returns a new result for this series.
        /// </summary>
        public abstract MergeResult Merge(Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler, string psMergeWinUser, int piMergeOptions);


        /// <summary>
        /// Collects actions from the source template and records TemplateRecord.
        /// </summary>
        public abstract void Fill(auditDAO.Records.TemplatesRecord poTemplateRecord, Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler);

        /// <summary>
        /// The branch a merge point's key stands for: the root itself for the root's key, else the ClassNode with that
        /// key. A missing key gives null; a found node that is not a ClassNode makes the cast throw.
        /// </summary>
        protected static TreeNodes.Branches.BaseBranchNode FindMergePointNode(ClassTree poClasstreeHandler, Guid poClassNodeKey)
        {
            return Equals(poClasstreeHandler.RootNode.Key, poClassNodeKey) ? (TreeNodes.Branches.BaseBranchNode)poClasstreeHandler.RootNode : (TreeNodes.Branches.ClassNode)poClasstreeHandler.RootNode.FindNodeByKey(poClassNodeKey);
        }
    }
}
