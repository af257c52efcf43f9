/*
 * Abstract base of the merge actions: a subclass first clones a source node's data into Node and
 * Item with InitNodeAndItem, then MergeTo applies that copy to a target node and records the
 * outcome in a MergeResult. The XmlInclude attributes let XmlSerializer handle the listed
 * subclasses where a BaseAction is declared.
 */
#region NAMESPACES
using System;

using AuditData.TreeNodes;
using AuditData.DatastoreItems;

using System.Xml.Serialization;
#endregion // NAMESPACES

namespace AuditData.Merge.Actions
{
    /// <summary>
    /// Base Action class for MergeDataset transactional actions
    /// </summary>
    [Serializable]
    [XmlInclude(typeof(ValueAction))]
    [XmlInclude(typeof(PermissionAction))]
    [XmlInclude(typeof(NoteAction))]
    [XmlInclude(typeof(AdaptionFlagAction))]
    [XmlInclude(typeof(AdaptionNodeAction))]
    [XmlInclude(typeof(PredictedEffortAction))]
    [XmlInclude(typeof(ExternalReferencesAction))]
    public abstract class BaseAction
    {
        /// <summary>
        /// Left unset by PermissionAction and PredictedEffortAction, so it can be null.
        /// </summary>
        public BaseNode Node;
        public BaseItem Item;

        /// <summary>
        /// ValueAction joins this with the item name by '|' for its error texts.
        /// </summary>
        public string ActionTargetPath = String.Empty; 
        /// <summary>
        /// Subclasses also assign this directly for skip notes, leaving MergeMessageType unchanged.
        /// </summary>
        public string MergeMessage = "";
        public MessageTypes MergeMessageType;

        /// <summary>
        /// Types of Messages
        /// </summary>
        public enum MessageTypes
        {
            NotSet = 0,
            WarningMessage = 1,
            ErrorMessage = 2
        }

        /// <summary>
        /// Target file
        /// </summary>
        public enum DataTarget
        {
            ClassTree = 0,
            DocumentTree = 1,
            DialogTree = 2
        }

        /// <summary>
        /// In the shown subclasses, true means the target matched and was updated or skipped. False
        /// means it was added to NotFoundActions.
        /// </summary>
        public abstract bool MergeTo(BaseNode poTargetADNode, string psMergeWinUser, Int32 piMergeOptions, MergeResult prResult);
        public abstract void InitNodeAndItem(BaseNode poADNode);

        public void SetMessage(MessageTypes peType, string psMessage)
        {
            MergeMessageType = peType;
            MergeMessage = psMessage;
        } // SetMessage()
    } // BaseAction
} // AuditData.Merge.Actions
