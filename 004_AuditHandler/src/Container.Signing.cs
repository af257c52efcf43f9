/*
 * Signs the container's functions with a vendor key, removes that signature, and builds two lookup
 * maps for display from the node tree. ChaptersByClassElement links each variable or function item
 * key to the chapters it appears under. SectionsByClassElement links each variable item key to a
 * first-seen position and the segments containing it. Each builder walks the tree recursively and
 * clears its map only on the top call with pbReset true. The matching string method then formats
 * whatever the builder last stored.
 */
using TorroBex;
using AuditData;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditHandler.ContainerInfo;
using auditDAO.Records;
using dorlaVik;
using NLog;
using SignedStoreHandler;
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace AuditHandler
{
    public sealed partial class Container : IDisposable
    {
        private static Logger moLogger = LogManager.GetCurrentClassLogger();

        #region "Sign & Verify"

        /// <summary>
        /// Removes the vendor signature from the container.
        /// </summary>
        public void RemoveSignature(VendorKey poVK, string pdProductVersion, int piUserLevel, bool pbSupressProgressForm = false)
        {
            // Two preconditions are checked in order: the container must be signed, and the given
            // key must be the one it was signed with. Either failure throws a German user message
            // before anything is changed.
            if (IsSigned())
            {
                if (IsCorrespondingVendorKey(poVK))
                {
                    // The vendor public key, the template binding signature and every function's
                    // signature text are all reset to empty strings.
                    this.MetaData.VendorPublicKey = "";
                    this.MetaData.SignatureTemplateVendorBinding = "";

                    foreach (AuditData.DatastoreItems.ClassElements.BaseClassFunctionItem loFunction in this.DatastoreHandler.GetItems<AuditData.DatastoreItems.ClassElements.BaseClassFunctionItem>())
                    {
                        loFunction.FunctionTextSignature = "";
                    }
                    // Only this successful path marks the container as modified.
                    this.DirtyFlag = true;
                }
                else
                {
                    throw new Exception("Falscher Herstellerschlüssel für diesen Container. Verwenden Sie den Herstellerschlüssel mit dem dieser Container erstellt wurde.");
                }

            }
            else
            {
                throw new Exception("Signatur kann nicht entfernt werden. Der Container enthält keine Signatur.");
            }
        }

        public void SignAll(Form poProgressOwnerForm, VendorKey poVK, string pdProductVersion, int piUserLevel, bool pbSetDirtyFlag, bool pbSupressProgressForm = false)
        {
            try
            {

                // Signing is allowed on an unsigned container or as a re-sign with the same key; a
                // container signed by another key must have its signature removed first.
                if (!IsSigned() || IsCorrespondingVendorKey(poVK))
                {

                    if (poVK != null)
                    {

                        // The registry is initialized before the key is checked against it, and
                        // the check runs before any container field is overwritten.
                        VendorKeyBootstrap.EnsureInitialized();
                        ValbeTo.Helper.PublicVendorKeyRegistry.EnsureAllowedForSigning(poVK.GetPublicKey(), true);
                        this.MetaData.VendorPublicKey = poVK.GetPublicKey();

                        // BindingVendor must be set before the next line, because the stored
                        // binding signature is computed over this just-assigned value.
                        this.TemplateRecord.BindingVendor = poVK.Owner.Company;
                        this.MetaData.SignatureTemplateVendorBinding = poVK.CreateSignature(this.TemplateRecord.BindingVendor);

                        System.Collections.Generic.List<AuditData.DatastoreItems.ClassElements.BaseClassFunctionItem> loFunctions = this.DatastoreHandler.GetItems<AuditData.DatastoreItems.ClassElements.BaseClassFunctionItem>();

                        if (!pbSupressProgressForm)
                        {
                            // The step count is the function count divided by 50 and rounded; for
                            // example, 120 functions give Math.Round(2.4) = 2 steps.
                            Handler.ShowProgress(poProgressOwnerForm, "Funktionen signieren", "vorbereiten", false, (int)Math.Round((double)loFunctions.Count / 50));

                        }

                        int liVonValue = 1;

                        foreach (AuditData.DatastoreItems.ClassElements.BaseClassFunctionItem loFunction in loFunctions)
                        {

                            if (!pbSupressProgressForm)
                            {
                                // A progress step is reported at every 50th function. With 120
                                // functions that is at 50 and 100, which matches the 2 steps
                                // announced above.
                                if (liVonValue % 50 == 0)
                                {
                                    Handler.NextProgressStep("Funktion " + liVonValue + " von " + loFunctions.Count);
                                }
                            }
                            // Each function gets its own signature over its FunctionText,
                            // replacing any earlier one, so re-signing with the same key refreshes
                            // all of them.
                            loFunction.FunctionTextSignature = poVK.CreateSignature(loFunction.FunctionText);
                            liVonValue += 1;
                        }

                        // Callers can sign without marking the container as modified by passing
                        // false.
                        if (pbSetDirtyFlag)
                        {
                            this.DirtyFlag = true;
                        }
                    }
                    else
                    {
                        throw new Exception("Kein Herstellerschlüssel angegeben!");
                    }
                }
                else
                {
                    throw new Exception("Der Container enthält bereits eine Signatur eines anderen Herstellers. Entfernen Sie zunächst die Signatur und signieren den Container dann erneut.");

                }
            }
            finally
            {
                // The progress form is closed on both the success path and every throwing path.
                Handler.CloseProgress();
            }
        }
        #endregion

        /// <summary>
        /// This is the standard dispose pattern: managed references are dropped only when called
        /// from Dispose(). The disposedValue flag makes second and later calls do nothing.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!this.disposedValue)
            {
                if (disposing)
                {
                    // Verwalteten Zustand (verwaltete Objekte) bereinigen
                    this._DatastoreHandler = null;
                    this._ClasstreeHandler = null;
                    this._DocumentTreeHandler = null;
                    this._DialogTreeHandler = null;
                    this._AssemblyBuilder = null;
                    this._MetaData = null;

                }

                this.disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // Finalization is suppressed because cleanup has already run.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The string is built from ChaptersByClassElement, so it reflects the last
        /// BuildChaptersByClassElementList run. For an element found in chapters A and B, it
        /// returns "Ⓚ 2    ⚑ A ⚑ B", in dictionary enumeration order. A null node, or an element
        /// with no entry, gives an empty string.
        /// </summary>
        public string BuildChapterStringByClassElement(AuditData.TreeNodes.ClassElements.BaseClassElementNode loNodeToCheck)
        {
            string lsRetVal = "";
            if (loNodeToCheck != null)
            {

                Dictionary<Guid, AuditData.TreeNodes.Branches.ChapterNode> loChapterKeyStringPartList = null;
            
                this.ChaptersByClassElement.TryGetValue(loNodeToCheck.Item.Key, out loChapterKeyStringPartList);

                if (loChapterKeyStringPartList != null && loChapterKeyStringPartList.Count > 0)
                {
                    lsRetVal = "Ⓚ " + loChapterKeyStringPartList.Count + "   ";

                    foreach (KeyValuePair<Guid, ChapterNode> loItem in loChapterKeyStringPartList)
                    {
                        lsRetVal += " ⚑ " + loItem.Value.OverloadText();
                    }
                }

    
            }

            return lsRetVal;
        }


        public enum OverloadAttachmentLevel
        {
            Reporter = 0,
            Manager = 1,
            Developer = 2
        }




        /// <summary>
        /// The tree is walked recursively, carrying the current chapter down. Chapter nodes replace
        /// it for their children, so each element is recorded under its innermost enclosing
        /// chapter. Function nodes also walk their parameter tree, and IfNodes walk their children
        /// and then their condition's parameter tree. Variable and function nodes reached while no
        /// chapter is current are not recorded.
        /// </summary>
        public void BuildChaptersByClassElementList(AuditData.TreeNodes.Branches.ChapterNode poChapter, AuditData.TreeNodes.BaseNode poADNode, bool pbReset)
        {
            if (pbReset)
            {
                // Every recursive call passes false, so only the top-level call starts a fresh
                // map.
                this.ChaptersByClassElement = new Dictionary<Guid, Dictionary<Guid, ChapterNode>>();
            }


            if ((poADNode is AuditData.TreeNodes.ClassElements.BaseClassVariableNode) && poChapter != null)
            {


                AuditData.TreeNodes.ClassElements.BaseClassVariableNode loVariableNode = (AuditData.TreeNodes.ClassElements.BaseClassVariableNode)poADNode;

                if (poChapter != null)
                {
                    // ist dieser Knoten in bereits vorhandenen Gültigkeitsbereichen enthalten?

                    Dictionary<Guid, AuditData.TreeNodes.Branches.ChapterNode> loChapterList = null;

                    // The inner dictionary is created on an element's first sighting. After that,
                    // a chapter key already present is skipped, so an element used several times
                    // in one chapter is listed once.
                    this.ChaptersByClassElement.TryGetValue(loVariableNode.Item.Key, out loChapterList);

                    if (loChapterList == null)
                    {
                        loChapterList = new Dictionary<Guid, ChapterNode>();

                        this.ChaptersByClassElement.Add(loVariableNode.Item.Key, loChapterList);
                    }
                    if (!loChapterList.ContainsKey(poChapter.Key))
                    {
                        loChapterList.Add(poChapter.Key, poChapter);
                    }
                }

                // für Variablen ist die Liste nun vollständig
            }
            else if ((poADNode is AuditData.TreeNodes.ClassElements.BaseClassFunctionNode) && poChapter != null)
            {

                if (poChapter != null)
                {
                    AuditData.TreeNodes.ClassElements.BaseClassFunctionNode loFunctionNode = (AuditData.TreeNodes.ClassElements.BaseClassFunctionNode)poADNode;

                    // ist dieser Knoten in bereits vorhandenen Gültigkeitsbereichen enthalten?

                    Dictionary<Guid, ChapterNode> loChapterList = null;

                    this.ChaptersByClassElement.TryGetValue(loFunctionNode.Item.Key, out loChapterList);

                    if (loChapterList == null)
                    {
                        loChapterList = new Dictionary<Guid, ChapterNode>();

                        this.ChaptersByClassElement.Add(loFunctionNode.Item.Key, loChapterList);
                    }

                    if (!loChapterList.ContainsKey(poChapter.Key))
                    {
                        loChapterList.Add(poChapter.Key, poChapter);
                    }
                }

                // sollten Variablen übergeben worden sein, so werden sie als zusätzliche Befehle ausgewertet und mit in die Liste vereinnahmt

                if (((AuditData.DatastoreItems.ClassElements.BaseClassFunctionItem)poADNode.Item).ParameterTreeHandler != null)
                {
                    // Variables passed as parameters to a function are attributed to the same
                    // chapter as the function call itself.
                    this.BuildChaptersByClassElementList(poChapter, ((AuditData.DatastoreItems.ClassElements.BaseClassFunctionItem)poADNode.Item).ParameterTreeHandler.RootNode, false);
                }
            }
            else
            {
                if (poADNode is AuditData.TreeNodes.Branches.IfNode)
                {

                    // in der Parametertree auf weitere Variablen prüfen

                    foreach (AuditData.TreeNodes.BaseNode loNode in ((AuditData.TreeNodes.Branches.IfNode)poADNode).Nodes)
                    {
                        this.BuildChaptersByClassElementList(poChapter, loNode, false);
                    }

                    // das IF-Statement selbst besitzt keine Klassenelemente in der NodeList

                    this.BuildChaptersByClassElementList(poChapter, ((AuditData.DatastoreItems.Branches.IfItem)poADNode.Item).ParameterTreeHandler.RootNode, false);
                }
                else if (poADNode is AuditData.TreeNodes.Branches.ChapterNode)
                {

                    foreach (AuditData.TreeNodes.BaseNode loNode in ((AuditData.TreeNodes.Branches.ChapterNode)poADNode).Nodes)
                    {
                        // The chapter node itself becomes the current chapter for its children.
                        // For example, a variable under chapter Inner, nested in chapter Outer, is
                        // recorded only under Inner.
                        this.BuildChaptersByClassElementList((AuditData.TreeNodes.Branches.ChapterNode)poADNode, loNode, false);
                    }
                }
                else if (poADNode is AuditData.TreeNodes.Branches.BaseBranchNode)
                {
                    // sonstige BranchNodes

                    foreach (AuditData.TreeNodes.BaseNode loNode in ((AuditData.TreeNodes.Branches.BaseBranchNode)poADNode).Nodes)
                    {
                        // Other branch nodes are containers only and pass the current chapter on
                        // unchanged.
                        this.BuildChaptersByClassElementList(poChapter, loNode, false);
                    }
                }
            }
        }

        



        /// <summary>
        /// This reads SectionsByClassElement as filled by BuildSectionsByClassElementList. For an
        /// element first met third in the walk and used in segment X, it returns "#2 ⌨ 1    ⚫ X". A
        /// null node or a missing entry gives an empty string.
        /// </summary>
        public string BuildSectionsStringByClassElement(AuditData.TreeNodes.ClassElements.BaseClassElementNode loNodeToCheck)
        {
            string lsRetVal = "";
            if (loNodeToCheck != null)
            {
                Tuple<long, Dictionary<Guid, SegmentNode>> loSectionKeyStringPartList = null;

                this.SectionsByClassElement.TryGetValue(loNodeToCheck.Item.Key, out loSectionKeyStringPartList);

                if (loSectionKeyStringPartList != null)
                {
                    lsRetVal = "#" + loSectionKeyStringPartList.Item1 + " ";

                    if (loSectionKeyStringPartList.Item2.Count > 0)
                    { 
                        lsRetVal += "⌨ " + loSectionKeyStringPartList.Item2.Count + "   ";

                        foreach (KeyValuePair<Guid, SegmentNode> loItem in loSectionKeyStringPartList.Item2)
                        {
                            lsRetVal += " ⚫ " + loItem.Value.OverloadText();
                        }
                    }
                }


            }

            return lsRetVal;
        }




        /// <summary>
        /// This walk records only variable nodes; function nodes get no special handling here.
        /// Segment nodes become the current segment for their children. Each variable also receives
        /// a position from SectionVPos in order of first encounter, counting from 0 after a reset.
        /// </summary>
        public void BuildSectionsByClassElementList(AuditData.TreeNodes.Branches.SegmentNode poSection, AuditData.TreeNodes.BaseNode poADNode, bool pbReset)
        {
            if (pbReset)
            {
                this.SectionsByClassElement = new Dictionary<Guid, Tuple<long, Dictionary<Guid, SegmentNode>>>();
                // The position counter restarts together with the map, so positions are 0-based
                // within one full walk.
                this.SectionVPos = 0;
            }


            if ((poADNode is AuditData.TreeNodes.ClassElements.BaseClassVariableNode) && poSection != null)
            {


                AuditData.TreeNodes.ClassElements.BaseClassVariableNode loVariableNode = (AuditData.TreeNodes.ClassElements.BaseClassVariableNode)poADNode;

                if (poSection != null)
                {
                    // ist dieser Knoten in bereits vorhandenen Gültigkeitsbereichen enthalten?

                    Tuple<long, Dictionary<Guid, AuditData.TreeNodes.Branches.SegmentNode>> loSectionTuple = null;

                    this.SectionsByClassElement.TryGetValue(loVariableNode.Item.Key, out loSectionTuple);

                    if (loSectionTuple == null)
                    {
                        // A position is assigned only when a variable is first seen, and later
                        // sightings keep it. For example, variables met in the order a, b, a get
                        // positions a = 0 and b = 1.
                        loSectionTuple = new Tuple<long, Dictionary<Guid, SegmentNode>>(SectionVPos, new Dictionary<Guid, SegmentNode>());
                        this.SectionVPos++;

                        this.SectionsByClassElement.Add(loVariableNode.Item.Key, loSectionTuple);
                    }
                    // Adding the same segment twice for one variable is skipped, so each segment
                    // appears once per variable.
                    if (!loSectionTuple.Item2.ContainsKey(poSection.Key))
                    {
                        loSectionTuple.Item2.Add(poSection.Key, poSection);
                    }
                }

                // für Variablen ist die Liste nun vollständig
            }
         
            else if (poADNode is AuditData.TreeNodes.Branches.SegmentNode)
            {
                foreach (AuditData.TreeNodes.BaseNode loNode in ((AuditData.TreeNodes.Branches.SegmentNode)poADNode).Nodes)
                {
                    // The inner segment replaces the outer one for its children, as with chapters.
                    this.BuildSectionsByClassElementList((AuditData.TreeNodes.Branches.SegmentNode)poADNode, loNode, false);
                }
            }
            else if (poADNode is AuditData.TreeNodes.Branches.BaseBranchNode && !(poADNode is PropertyOverloadTextNode))
            {
                // sonstige BranchNodes

                foreach (AuditData.TreeNodes.BaseNode loNode in ((AuditData.TreeNodes.Branches.BaseBranchNode)poADNode).Nodes)
                {
                    this.BuildSectionsByClassElementList(poSection, loNode, false);
                }
            }
 
        }
    }
}
