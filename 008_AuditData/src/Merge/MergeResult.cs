/*
 * Outcome of one merge run: the affected items, the actions sorted by outcome into created,
 * updated, skipped and not found, and a total count. BuildTextLog turns these into a German
 * plain-text report.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using AuditData.DatastoreItems;
using AuditData.Merge.Actions;

namespace AuditData.Merge
{
    public sealed class MergeResult
    {
        public DateTime JobDate;
        public string JobSourceFilename;
        public string JobTargetFilename;

        public List<BaseItem> UpdatedItems = new List<BaseItem>();

        public List<BaseAction> CreatedActions = new List<BaseAction>();
        public List<BaseAction> UpdatedActions = new List<BaseAction>();
        public List<BaseAction> SkippedActions = new List<BaseAction>();
        public List<BaseAction> NotFoundActions = new List<BaseAction>();
        /// <summary>
        /// Set by the code that runs the merge; BuildTextLog prints it as given and does not
        /// compute it from the lists.
        /// </summary>
        public int TotalActionCount;

        /// <summary>
        /// Builds a header with the job date in current-culture format and the counts. It then
        /// appends the merge message of each not-found action, then of each skipped action, and
        /// writes each block only when its list is non-empty.
        /// </summary>
        public string BuildTextLog()
        {
            string strRet = null;

            strRet = "";


            strRet = strRet + "Import vom " + Convert.ToString(JobDate);
            strRet += "\n------------------------------------------------------------------------------------";
            strRet = strRet + "\nIm Ziel gefunden oder angelegt: " + TotalActionCount.ToString();
            strRet = strRet + "\n    - davon angelegt: " + CreatedActions.Count.ToString();
            strRet = strRet + "\n    - davon aktualisiert: " + UpdatedActions.Count.ToString();
            strRet = strRet + "\n    - davon übersprungen: " + SkippedActions.Count.ToString();
            strRet = strRet + "\nNicht im Ziel vorhanden: " + NotFoundActions.Count.ToString();

            if (NotFoundActions.Count > 0)
            {
                strRet += "\n------------------------------------------------------------------------------------";
                strRet += "\nIm Ziel nicht vorhandene Elemente:";
                strRet += "\n------------------------------------------------------------------------------------";
                foreach (BaseAction poAction in NotFoundActions)
                {
                    strRet = strRet + "\n" + poAction.MergeMessage;
                }
            }

            if (SkippedActions.Count > 0)
            {
                strRet += "\n------------------------------------------------------------------------------------";
                strRet += "\nIm Ziel übersprungene Elemente:";
                strRet += "\n------------------------------------------------------------------------------------";
                foreach (BaseAction poAction in SkippedActions)
                {
                    strRet = strRet + "\n" + poAction.MergeMessage;
                }
            }
           

            // Lines are joined with \n while building and switched to \r\n at the end, which also
            // converts any \n inside the merge messages.
            return strRet.Replace("\n", "\r\n");
        }

    }
}
