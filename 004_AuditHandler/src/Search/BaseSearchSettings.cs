/*
 * Abstract base for searches: fields choose the trees to search and a match limit, and subclasses
 * supply the matching, description, tooltip and image name.
 */
using System;
using AuditData;
using AuditData.DatastoreItems;

namespace AuditHandler.Search
{
    public abstract class BaseSearchSettings
    {
        public bool SearchInDocumentTree = true;	  //Search places...
        public bool SearchInClassTree = true;
        public bool SearchInDialogTree = true;

        public bool ReduceVarsByPermission = false;

        public int MatchLimit = 10000;

        public abstract string GetSearchShortDescription();
        public abstract string GetTooltipInfo();
        public abstract string GetSearchImageName();

        public abstract bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText);   //Function must be overridden

        /// <summary>
        /// Appends the current local time as 24-hour HH:mm:ss inside a fixed text.
        /// </summary>
        protected string GetTootipTimeExtension() {  return " - (Stand " + DateTime.Now.ToString("HH:mm:ss") + " Uhr)"; }
    }
}
