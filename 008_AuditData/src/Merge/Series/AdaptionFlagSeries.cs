/*
 * Collects a merge action for each datastore item with adaption flags whose HideInDocumentFlag is
 * set, then replays the actions against the datastore given to Merge. That datastore may differ
 * from the one Fill read. Items found by key are merged into their declaration node, and the rest
 * are reported as not found.
 */
using System;
using System.Collections.Generic;
using AuditData.Handler;
using System.Xml.Serialization;
using AuditData.DatastoreItems;
using AuditData.Merge.Actions;
using AuditData.Merge;
using NLog;
using auditDAO.Records;

namespace AuditData.Merge.Series
{
    public sealed class AdaptionFlagSeries : BaseSeries
    {

        private static NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();

        public override void Fill(auditDAO.Records.TemplatesRecord poTemplateRecord, Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler)
        {

            List<BaseItem> poItems = poDatastoreHandler.GetItems();

            TemplateRecord = poTemplateRecord;

            foreach (BaseItem poItem in poItems)
            {

                if (poItem.HasAdaptionFlags())
                {
                    if (poItem.AdaptionFlags.HideInDocumentFlag)
                    {
                        // One action per item; items without the hide flag are not carried over.
                        Actions.Add(new AdaptionFlagAction() { Item = poItem });
                    }
                }
            }


        }

        public override MergeResult Merge(Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler, string psMergeWinUser, int piMergeOptions)
        {

            MergeResult poRet = null;

            moLogger.Info("Merge Flags. Options=" + piMergeOptions);

            poRet = new MergeResult();
            // JobDate is the time of the merge, not of the export.
            poRet.JobDate = System.DateTime.Now;
            // Each element of Actions is cast to AdaptionFlagAction, so any other action type in
            // the list throws InvalidCastException.
            foreach (AdaptionFlagAction poAction in Actions)
            {

                BaseItem poExistingItem = poDatastoreHandler.GetItemByKey(poAction.Item.Key);

                // Matching is by item key only.
                if (poExistingItem != null)
                {
                    poAction.MergeTo(poExistingItem.DeclarationNode, psMergeWinUser, piMergeOptions, poRet);
                }
                else
                {
                    poRet.NotFoundActions.Add(poAction);
                }
            }

            return poRet;
        }

        #region "Constructors"
        public AdaptionFlagSeries() { }
        #endregion
    }
}
