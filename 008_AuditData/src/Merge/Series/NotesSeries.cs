/*
 * Collects a note action for each datastore item that accepts a note and has one, then merges the
 * notes by key into the target datastore passed to Merge. Targets that are missing go to the
 * not-found list. So do targets that exist but do not accept a note, and these also get an error
 * message.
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
    public sealed class NotesSeries : BaseSeries
    {
        public override void Fill(auditDAO.Records.TemplatesRecord poTemplateRecord, Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler)
        {

            List<BaseItem> poItems = poDatastoreHandler.GetItems();

            TemplateRecord = poTemplateRecord;

            foreach (BaseItem poItem in poItems)
            {

                if (poItem.CanAddNote())
                {
                    if (poItem.HasNote())
                    {
                        Actions.Add(new NoteAction() { Item = poItem });
                    }
                }
            }


        }

        public override MergeResult Merge(Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler, string psMergeWinUser, int piMergeOptions)
        {

            MergeResult poRet = null;

            moLogger.Info("Merge Notes. Options=" + piMergeOptions);

            poRet = new MergeResult();

            poRet.JobDate = System.DateTime.Now;

            // The loop casts each element to NoteAction, so any other action type in the list
            // throws.
            foreach (NoteAction poAction in Actions)
            {

                BaseItem poExistingItem = poDatastoreHandler.GetItemByKey(poAction.Item.Key);

                if (poExistingItem != null)
                {
                    // CanAddNote is checked again on the target, since the source item's
                    // permission says nothing about the item with the same key there.
                    if (poExistingItem.CanAddNote())
                    {
                        poAction.MergeTo(poExistingItem.DeclarationNode, psMergeWinUser, piMergeOptions, poRet);
                    }
                    else
                    {
                        poAction.SetMessage(BaseAction.MessageTypes.ErrorMessage, "Zielelement lässt keine Notiz zu.");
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
        public NotesSeries() { }
        #endregion

        private static NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
    }
}
