/*
 * Collects an action for each datastore item that both allows and has external references, then
 * merges the actions into items with the same key in a target datastore. A target item is used
 * only if it also allows external references. Otherwise, or when no item has the key, the action
 * goes to the not-found list.
 */
using System;
using System.Collections.Generic;
using AuditData.Handler;
using AuditData.DatastoreItems;
using AuditData.Merge.Actions;
using AuditData.Merge;
using NLog;
using auditDAO.Records;

namespace AuditData.Merge.Series
{
    public sealed class ExternalReferencesSeries : BaseSeries
    {
        private static NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();

        public override void Fill(auditDAO.Records.TemplatesRecord poTemplateRecord, Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler)
        {

            List<BaseItem> poItems = poDatastoreHandler.GetItems();

            TemplateRecord = poTemplateRecord;

            foreach (BaseItem poItem in poItems)
            {

                if (poItem.CanAddExternalReferences())
                {
                    if (poItem.HasExternalReferences())
                    {
                        Actions.Add(new ExternalReferencesAction() { Item = poItem });
                    }
                }
            }


        }

        public override MergeResult Merge(Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler, string psMergeWinUser, int piMergeOptions)
        {

            MergeResult poRet = null;

            moLogger.Info("Merge ExternalReferences. Options=" + piMergeOptions);
            poRet = new MergeResult();
            poRet.JobDate = System.DateTime.Now;

            // Every entry in Actions is cast to ExternalReferencesAction, so other action types in
            // the list throw.
            foreach (ExternalReferencesAction poAction in Actions)
            {

                BaseItem poExistingItem = poDatastoreHandler.GetItemByKey(poAction.Item.Key);

                if (poExistingItem != null)
                {
                    // The target's own permission is checked again, since the source item allowing
                    // references says nothing about the item with the same key in the target.
                    if (poExistingItem.CanAddExternalReferences())
                    {
                        poAction.MergeTo(poExistingItem.DeclarationNode, psMergeWinUser, piMergeOptions, poRet);
                    }
                    else
                    {
                        // Only this case sets an error message on the action; an action whose key
                        // is absent is listed without one.
                        poAction.SetMessage(BaseAction.MessageTypes.ErrorMessage, "Zielelement lässt keine externen Referenzen zu.");
                        poRet.NotFoundActions.Add(poAction);
                    }
                }
                else
                {
                    poRet.NotFoundActions.Add(poAction);
                }
            }

            return poRet;
        }


        #region "Constructors"
        public ExternalReferencesSeries() { }
        #endregion
    }
}
