/*
 * Builds HTML and DOCX previews and finished Word documents from document tree nodes, and merges
 * adaption paragraphs and time entries from another container into this one. The preview methods
 * pick either a multi-node DOM build or a single start-node build, then save through the document
 * builder. The Word export also sets a shell title and replaces bracketed placeholders with
 * current variable and function values. Synchronisation walks the source container's tree
 * depth-first and looks up each adaption item by key in this container's datastore. It copies the
 * item and each of its separately dated parts only where the source is strictly newer, and records
 * every decision in a SyncResult as synced, skipped or warning.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using AuditData;
using AuditData.Serializer;
using AuditData.TreeNodes;
using System.IO;
using lanneTec.Document;
using AuditData.DatastoreItems;
using AuditData.TreeNodes.Branches;
using ValbeTo;
using System.Windows.Forms;

using lanneTec.Document.Generators;
using AuditData.DatastoreItems.Branches;
using AuditData.Handler;
using AuditData.DatastoreItems.ClassElements;
using NLog;
using auditDAO.Records;
using AuditHandler.CopyPaste;
using AuditHandler.Results;

namespace AuditHandler
{
    public sealed partial class Container : IDisposable
    {
        // Erzeugung einer HTML-Vorschau
        public void CreatePreviewHTML(bool pbBuildMultiPreview, bool pbIgnoreSwitches, bool pbShowChapterSections, bool pbColorizeValues, bool pbCreateCharts, bool pbLastNodeIsChapterLink, 
            List<BaseBranchNode> poDocViewNodes, 
            List<BaseNode> poMarkupNodes,
            String psCSSFilenameFQ, String psHTMLFilenameFQ, 
            String psTempBuildPath, String psExcelChartSystemTemplatesPath, String psExcelChartCustomTemplatesPath)
        {
            // The paths arrive fully qualified. A null node list logs the request but builds and
            // writes nothing.
            moLogger.Info("Vorschau HTML erzeugen nach '{0}'", psHTMLFilenameFQ);

            if (poDocViewNodes != null)
            {
                // This is set before any DOM is built, so the build that follows runs with the
                // current colour choice.
                DocumentBuilder.ColorizeVariablesAndFunctions = pbColorizeValues;

                // Chapter sections force the multi-node build over all view and markup nodes,
                // whatever pbBuildMultiPreview says. The single start-node build runs only when
                // both flags are false, and it reads poDocViewNodes[0]. An empty but non-null list
                // therefore throws ArgumentOutOfRangeException there before anything is saved.
                if (pbShowChapterSections)
                {
                    _DocumentBuilder.BuildMultiPreviewDOM(pbIgnoreSwitches, pbCreateCharts, pbLastNodeIsChapterLink, poDocViewNodes, poMarkupNodes, psTempBuildPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath);
                    DocumentBuilder.SaveHTML(psCSSFilenameFQ, psHTMLFilenameFQ);
                }
                else
                {
                    // Intelligent oder normale Vorschau?
                    if (pbBuildMultiPreview)
                    {
                        // Intelligent
                        _DocumentBuilder.BuildMultiPreviewDOM(pbIgnoreSwitches, pbCreateCharts, pbLastNodeIsChapterLink, poDocViewNodes, poMarkupNodes, psTempBuildPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath);
                        DocumentBuilder.SaveHTML(psCSSFilenameFQ, psHTMLFilenameFQ);
                    }
                    else
                    {
                        // Normal - immer nur von einem Start-Node ausgehend
                        _DocumentBuilder.BuildPreviewDOM(pbIgnoreSwitches, pbCreateCharts, poDocViewNodes[0], psTempBuildPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath);
                        DocumentBuilder.SaveHTML(psCSSFilenameFQ, psHTMLFilenameFQ);
                    }
                }

            }

        }



        // Erzeugung einer DOCX-Vorschau
        public void CreatePreviewDOCX(bool pbBuildMultiPreview, bool pbIgnoreSwitches, bool pbShowChapterSections, bool pbColorizeValues, bool pbCreateCharts, bool pbLastNodeIsChapterLink, 
            List<BaseBranchNode> poDocViewNodes, 
            List<BaseNode> poMarkupNodes,
            String psDOTXFilenameFQ, String psDOCXFilenameFQ, 
            String psTempBuildPath, String psExcelChartSystemTemplatesPath, String psExcelChartCustomTemplatesPath)
        {
            // Same branching as the HTML preview. Only the style loading and the save target
            // differ.
            moLogger.Info("Vorschau erzeugen nach '{0}'", psDOCXFilenameFQ);

            if (poDocViewNodes != null)
            {
                // Word styles are read from the DOTX template before the DOM is built, so the
                // style information is in place for the build. SaveDocX later receives the same
                // template path.
                DOM.WordStyleInfos = DOCXGenerator.GetStyleSFromDOTX(psDOTXFilenameFQ);
                DocumentBuilder.ColorizeVariablesAndFunctions = pbColorizeValues;

                // Chapter sections or the multi-preview flag lead to the multi-node build.
                // Otherwise only the first view node is used as the start node.
                if (pbShowChapterSections)
                {
                    _DocumentBuilder.BuildMultiPreviewDOM(pbIgnoreSwitches, pbCreateCharts, pbLastNodeIsChapterLink, poDocViewNodes, poMarkupNodes, psTempBuildPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath);
                    DocumentBuilder.SaveDocX(psDOTXFilenameFQ, psDOCXFilenameFQ);
                }
                else
                {
                    // Intelligent oder normale Vorschau?
                    if (pbBuildMultiPreview)
                    {
                        // Intelligent
                        _DocumentBuilder.BuildMultiPreviewDOM(pbIgnoreSwitches, pbCreateCharts, pbLastNodeIsChapterLink, poDocViewNodes, poMarkupNodes, psTempBuildPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath);
                        DocumentBuilder.SaveDocX(psDOTXFilenameFQ, psDOCXFilenameFQ);
                    }
                    else
                    {
                        // Normal - immer nur von einem Start-Node ausgehend
                        _DocumentBuilder.BuildPreviewDOM(pbIgnoreSwitches, pbCreateCharts, poDocViewNodes[0], psTempBuildPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath);
                        DocumentBuilder.SaveDocX(psDOTXFilenameFQ, psDOCXFilenameFQ);
                    }
                }

            }
        }


        // Erzeugung einer DOCX auf Basis eines angegebenen Knotens
        public void CreateWordDOCX(bool pbIgnoreSwitches, bool pbColorizeValues, BaseBranchNode poNode, String psDOTXFilenameFQ, String psDOCXFilenameFQ, String psTempBuildPath, String psExcelChartSystemTemplatesPath, String psExcelChartCustomTemplatesPath, DOM.StartNodeDOM poStartNodeCallback)
        {
            // Unlike the previews, this has no null guard and always builds from the single node
            // passed in.
            moLogger.Info("DOCX erzeugen nach '{0}'", psDOCXFilenameFQ);

            DOM.WordStyleInfos = DOCXGenerator.GetStyleSFromDOTX(psDOTXFilenameFQ);
            DocumentBuilder.ColorizeVariablesAndFunctions = pbColorizeValues;
            // Chart creation is always on here. The builder gets the output folder plus a file
            // prefix made from the target name, e.g. out\Report.docx gives folder out and prefix
            // Report_. The start-node callback is passed straight through.
            _DocumentBuilder.BuildWordDOM(pbIgnoreSwitches, true, poNode, psTempBuildPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath, Path.GetDirectoryName(psDOCXFilenameFQ), Path.GetFileNameWithoutExtension(psDOCXFilenameFQ) + "_", poStartNodeCallback);
            DocumentBuilder.SaveDocX(psDOTXFilenameFQ, psDOCXFilenameFQ);

            // Setting the title is best-effort: any exception in this block is logged and
            // swallowed, so the placeholder replacement below still runs.
            try
            {
                // Needs the saved file to exist and the Windows shell property API to be
                // supported. Otherwise the document title is left as the generator wrote it.
                if (File.Exists(psDOCXFilenameFQ) && Microsoft.WindowsAPICodePack.Shell.ShellObject.IsPlatformSupported)
                {
                    // Titelangabe im DOCX generieren
                    String lcDOCXDocTitle = "";

                    // Pieces are appended only for records that are set. E.g. assessment A,
                    // subject S and template T with identity X and version 3 give 'A - S: T - X -
                    // Version 3'. With only the subject set, the title is ' - S'.
                    if (AssessmentRecord != null)
                    {
                        lcDOCXDocTitle += AssessmentRecord.Name;
                    }

                    if (SubjectRecord != null)
                    {
                        lcDOCXDocTitle += " - " + SubjectRecord.Name;
                    }

                    // A template whose name is blank after trimming adds nothing. Otherwise the
                    // name is appended untrimmed, followed by identity and version.
                    if (TemplateRecord != null && !String.IsNullOrEmpty(TemplateRecord.Name.Trim()))
                    {
                        lcDOCXDocTitle += ": " + TemplateRecord.Name + " - " + TemplateRecord.Identity + " - Version " + TemplateRecord.Version;
                    }

                    // The title is written only if something other than whitespace was collected.
                    if (!String.IsNullOrEmpty(lcDOCXDocTitle.Trim()))
                    {
                        Microsoft.WindowsAPICodePack.Shell.ShellObject shell = Microsoft.WindowsAPICodePack.Shell.ShellFile.FromFilePath(psDOCXFilenameFQ);

                        shell.Properties.System.Title.Value = lcDOCXDocTitle;
                    }
                }
            } catch (Exception ex)
            {
                moLogger.Error(ex);
            }

            // Pairs of placeholder text and display value, handed to the generator for the already
            // saved file.
            List<Tuple<String, String>> poVars = new List<Tuple<string, string>>();

            // Platzhalter mit Werten ersetzen
            List<BaseClassElementItem> poADItems = DatastoreHandler.GetItems<BaseClassElementItem>();
            // When the datastore returns null, no replacement call is made. An empty filtered list
            // still triggers the call.
            if (poADItems != null)
            {
                foreach (BaseClassElementItem loItem in poADItems)
                {
                    // Only variables and functions qualify. IfItem is excluded even when it also
                    // passes one of the two type checks.
                    if ((loItem is BaseClassVariableItem || loItem is BaseClassFunctionItem) && !(loItem is IfItem))
                    {
                        // The placeholder is the trimmed item name in square brackets, e.g. '
                        // Total ' becomes '[Total]'. The value is the item's display string taken
                        // at its declaration node.
                        poVars.Add(new Tuple<string, string>("[" + loItem.Name.Trim() + "]", loItem.ValueDisplayString(loItem.DeclarationNode)));
                    }
                }

                DOCXGenerator.ReplacePlaceholderWithValues(psDOCXFilenameFQ, poVars);
            }
        }


        /// <summary>
        /// Wraps the given node in a fresh CopyContainer via AddClassNode and returns it. This
        /// instance keeps no reference to it.
        /// </summary>
        public CopyContainer CopyClassBranch(BaseNode poADNode)
        {
            CopyContainer loContainer = new CopyContainer();
            loContainer.AddClassNode(poADNode);
            return loContainer;
        }

        /// <summary>
        /// Returns true only when the incoming adaption paragraph is to be left out of the merge.
        /// That happens when this datastore has no adaption item under its key but does hold one
        /// under the same parent key whose serialized Adaptions match exactly. Deleted source items
        /// and items already present by key return false. As a side effect, every target adaption
        /// item without a declaration node that the scan reaches is removed from the datastore, and
        /// its Adaptions are logged.
        /// </summary>
        private Boolean Hotfix17_SkipMergeAdaptionOnDuplicate(AdaptionParagraphNode poCurrentNode)
        {
            AdaptionParagraphItem loCurrentItem = poCurrentNode.Item;
            if(loCurrentItem.DeletedState)
            {
                return false;
            }

            BaseItem loExisitingItem = DatastoreHandler.GetItemByKey(loCurrentItem.Key);
            // A key match of a different item type does not return here. It falls through to the
            // content scan.
            if (loExisitingItem!=null && loExisitingItem is AdaptionParagraphItem)
            {
                // Fall normal - Node oder Item ist am Ziel schon vorhanden
                return false;
            }

            // Hotfix -----
            List<AdaptionParagraphItem> loADItems = DatastoreHandler.GetItems<AdaptionParagraphItem>();
            if(loADItems != null && loADItems.Count > 0)
            {
                // The source Adaptions are serialized once to XML and compared as strings with
                // each candidate. Equality here means identical serialized content under different
                // keys.
                String lcXml = ValbeTo.XMLFunctions.ObjectToString(loCurrentItem.Adaptions);
                foreach (AdaptionParagraphItem item in loADItems)
                {
                    // The parent comparison reads poCurrentNode.ParentNode.Key, so the incoming
                    // node must have a parent.
                    if (item.DeclarationNode != null)
                    {
                        // Item im Ziel am Baum vorhanden

                        if (poCurrentNode.ParentNode.Key.Equals(item.DeclarationNode.ParentNode.Key))
                        {
                            // Im Baum gleiche Position vergleichen
                            if(ValbeTo.XMLFunctions.ObjectToString(item.Adaptions).Equals(lcXml))
                            {
                                // Gleficher env Inhalt, separate Keys - typischer HB-Fehler generiert durch einen definitiven Fehler in früheren AH-Versionen!
                                moLogger.Info("HOTFIX Merge: Doppelte Überarbeitung wird nicht gemerged - Item-Key " + poCurrentNode.Item.Key);
                                moLogger.Info("HOTFIX Merge: ==============================================================");
                                moLogger.Info("HOTFIX Merge: " + lcXml);
                                moLogger.Info("HOTFIX Merge: ==============================================================");
                                // Returning here ends the scan. Node-less items after the match
                                // are not removed in this call.
                                return true;
                            }
                        }

                    }
                    else
                    {
                        // Item im Ziel ohne Node - typischer HB-Fehler generiert durch einen definitiven Fehler in früheren AH-Versionen!
                        DatastoreHandler.RemoveItemByKey(item.Key);
                       
                        // Removal happens during the same pass as the duplicate search, before a
                        // later match could stop the loop.
                        String lcXml2 = ValbeTo.XMLFunctions.ObjectToString(item.Adaptions);
                        moLogger.Info("HOTFIX remove: AdaptionItem ohne Node im Ziel wurde aus dem DS entfernt - Item-Key " + item.Key);
                        moLogger.Info("HOTFIX remove: ==============================================================");
                        moLogger.Info("HOTFIX remove: " + lcXml2);
                        moLogger.Info("HOTFIX remove: ==============================================================");
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns the sibling directly before the node in its parent's list, or null when the node
        /// is first. E.g. index 3 yields the node at index 2, and index 0 yields null. The node
        /// must have a parent.
        /// </summary>
        private BaseNode GetNodeBefore(BaseNode poADNode)
        {
            BaseNode loNode = null;
                    loNode = null;
                    int lnIndex = poADNode.ParentNode.Nodes.IndexOf(poADNode);
                    if (lnIndex > 0)
                    {
                        loNode = poADNode.ParentNode.Nodes.ElementAt(lnIndex - 1);
                    }
            return loNode;
        }

        /// <summary>
        /// Handles poCurrentNode and then its children depth-first, merging each adaption paragraph
        /// of the source tree into this container's datastore and tree. Errors on one node become a
        /// warning with the exception message and do not stop the walk, because the child recursion
        /// sits outside the try.
        /// </summary>
        private void SyncNodesRec(BaseNode poCurrentNode, Container poSourceContainer, SyncResult poResult)
        {
            // Short-circuit evaluation means the duplicate check, with its cleanup side effect,
            // runs only for adaption paragraph nodes.
            if (poCurrentNode is AdaptionParagraphNode
                && !Hotfix17_SkipMergeAdaptionOnDuplicate((AdaptionParagraphNode)poCurrentNode))
            {
                try
                {
                    AdaptionParagraphItem loSourceItem = ((AdaptionParagraphNode)poCurrentNode).Item;

                    // The lookup uses the source item's key in this container, so matching between
                    // containers depends on shared keys.
                    BaseItem loTargetItem = DatastoreHandler.GetItemByKey(loSourceItem.Key);

                    // Repair case: the item exists here but has no tree node. A new node with the
                    // source node's key is created, bound to the item through an explicit
                    // ItemRefHandler, and attached to the root.
                    if (loTargetItem != null
                        && loTargetItem.DeclarationNode == null)
                    {
                        moLogger.Warn("DeclarationNode für das AdaptionItem '" + loTargetItem.Key + "' musste widerhergestellt werden.");

                        BaseNode loADNode = new AdaptionParagraphNode();
                        loADNode.Key = poCurrentNode.Key;

                        loADNode = loTargetItem.CreateNewDeclarationNodeWith(loADNode, new Guid());

                        // ItemRefHandler explicit erzeugen, der übernimmt später die Verwaltung der ItemReferenz.
                        loADNode.ItemRefHandler = new ItemRefHandler();
                        loADNode.ItemRefHandler.Reference = new KeyValuePair<Guid, BaseItem>(loTargetItem.Key, loTargetItem);

                        DocumentTreeHandler.RootNode.AddNode(loADNode);
                    }

                    // Second case: there is no item here, or its current parent rejects adaption
                    // paragraphs. A new item is created under the source key with only Name and
                    // Text copied, and a node keyed like the source node is added to the root.
                    // Adaptions and the dated parts arrive only through the comparisons below.
                    if (loTargetItem == null || !loTargetItem.DeclarationNode.ParentNode.AppendAllowed(typeof(AdaptionParagraphNode)))
                    {
                        // Kein Ziel-Item bzw. die Attributtypen zwischen Ziel- und Quell-Item sind unterschiedlich (z.B. Wenn-Item in eine Attributleiste)
                        loTargetItem = DatastoreHandler.CreateNewItem(typeof(AdaptionParagraphItem), loSourceItem.Key);
                        loTargetItem.Name = loSourceItem.Name;
                        loTargetItem.Text = loSourceItem.Text;

                        BaseNode loADNode = new AdaptionParagraphNode();
                        loADNode.Key = poCurrentNode.Key;
                        loADNode = loTargetItem.CreateNewDeclarationNodeWith(loADNode, poCurrentNode.Key);

                        // ItemRefHandler explicit erzeugen, der übernimmt später die Verwaltung der ItemReferenz.
                        loADNode.ItemRefHandler = new ItemRefHandler();
                        loADNode.ItemRefHandler.Reference = new KeyValuePair<Guid, BaseItem>(loTargetItem.Key, loTargetItem);

                        DocumentTreeHandler.RootNode.AddNode(loADNode);
                    }


                    // If source and target items differ in type, nothing is merged and a warning
                    // is reported.
                    if (loTargetItem != null)
                    {
                        // Class muss gleich sein, ansonsten wurde das Zieltemplate "versaut" anderweitig durch einen falschen Datentyp!
                        if (loSourceItem.GetType().Equals(loTargetItem.GetType()))
                        {

                            AdaptionParagraphItem loTargetADItem = (AdaptionParagraphItem)loTargetItem;


                            // The strictly newer source wins. Equal timestamps count as not newer
                            // and land in the skipped list. On update, login, deleted flag and
                            // Adaptions follow the date, and the node is repositioned.
                            if (loTargetADItem.ModifyDate < loSourceItem.ModifyDate)
                            {
                                loTargetADItem.ModifyDate = loSourceItem.ModifyDate;
                                loTargetADItem.ModifyWinLogin = loSourceItem.ModifyWinLogin;
                                loTargetADItem.DeletedState = loSourceItem.DeletedState;
                                loTargetADItem.Adaptions = loSourceItem.Adaptions;

                                // Node an iene andere Stelle im Baum verschieben wenn das Eltern-Element geändert wurde!
                                BaseBranchNode loTargetADNode = (BaseBranchNode)DocumentTreeHandler.GetNodeByKey(loSourceItem.DeclarationNode.ParentNode.Key);
                                // The new parent is the target node whose key equals the source
                                // node's parent key. When no such node exists here, the root is
                                // used.
                                if (loTargetADNode == null)
                                {
                                    // Toplevel
                                    loTargetADNode = DocumentTreeHandler.RootNode;
                                }

                                // Default position is the top of the new parent.
                                int lnTargetPosIndex = 0;

                                // For a live item landing in the root, the start position comes
                                // from GetFirstPositionIndexWithouDeletedNodes instead of 0.
                                // Deleted items are moved to index 0 further down.
                                if (!loTargetADItem.DeletedState && loTargetADNode is DocumentTreeRootNode)
                                {
                                    // Bei gelöschten AdaptionParagraph-Items wird mit den bisherigen Tochternodes in der Root meist die Liste der Änderungen abgeschnitten da die Icons aufgrund der Aktion im LO das ganze nicht als Icon-Anhängegs-Node darstellen kann.
                                    lnTargetPosIndex = DocumentTreeHandler.GetFirstPositionIndexWithouDeletedNodes();
                                }

                                // The source node's preceding sibling acts as anchor. If a node
                                // with that key is a direct child of the new parent, the item is
                                // placed right after it. Otherwise the default position stays.
                                BaseNode loSourceADNodeBefore = GetNodeBefore(loSourceItem.DeclarationNode);
                                if (loSourceADNodeBefore != null)
                                {
                                    BaseNode loTargetADNodeBefore = loTargetADNode.GetChildByNodeKey(loSourceADNodeBefore.Key);
                                    if (loTargetADNodeBefore != null)
                                    {
                                        // When the item already sits in that parent, its current
                                        // index decides the offset. E.g. children [D, P, Q] with
                                        // anchor Q at 2 and D at 0 give index 2. Children [P, Q,
                                        // D] with D at 2 and Q at 1 give 1 + 1 = 2.
                                        if (loTargetADNode.Equals(loTargetADItem.DeclarationNode.ParentNode))
                                        {
                                            // gleiche Gruppe bzw. Überabeitung gleicher Gruppe: gleiche Node merken und Node dahinter in neuer Struktur einfügen
                                            if (loTargetADNode.Nodes.IndexOf(loTargetADItem.DeclarationNode) < loTargetADNode.Nodes.IndexOf(loTargetADNodeBefore))
                                            {
                                                // Vorwärts, Zielknoten einmer unterhalb des vorherigen Knotens im neuen Baum platzieren
                                                lnTargetPosIndex = loTargetADNode.Nodes.IndexOf(loTargetADNodeBefore);
                                            }
                                            else
                                            {
                                                // In diesem Fall: Zielknoten einer dahinter im neuen Baum platzieren
                                                lnTargetPosIndex = loTargetADNode.Nodes.IndexOf(loTargetADNodeBefore) + 1;
                                            }

                                        }
                                        else
                                        {
                                            // Andere Gruppe als "davor": Node in der gleichen Liste am Ende einfügen!
                                            lnTargetPosIndex = loTargetADNode.Nodes.IndexOf(loTargetADNodeBefore) + 1;
                                        }
                                    }
                                }

                                // The target's existing declaration node is moved. The source node
                                // object is not taken over.
                                loTargetADItem.DeclarationNode.MoveNode(loTargetADNode, lnTargetPosIndex);
                                poResult.SyncAdaptionNodes.Add(new ItemResultInfo(loSourceItem, "Aktualisiert"));
                            }
                            else if (loTargetADItem.ModifyDate >= loSourceItem.ModifyDate)
                            {
                                poResult.SkippedAdaptionNodes.Add(new ItemResultInfo(loSourceItem, "Abschnitt in der Quelle ist nicht neuer"));
                            }

                            // Gelöschte Items immer im ersten Level!!!!! Falls Stammordner (Expertenmodus) denn im Stammordner!
                            if (loSourceItem.DeletedState)
                            {
                                // Deleted items are moved to index 0 of their current parent every
                                // time, whether or not the date comparison above updated them.
                                loTargetADItem.DeclarationNode.ParentNode.Nodes.Remove(loTargetADItem.DeclarationNode);
                                loTargetADItem.DeclarationNode.ParentNode.Nodes.Insert(0, loTargetADItem.DeclarationNode);
                            }

                            // External references, notes and adaption flags each carry their own
                            // timestamp and login and merge independently of ModifyDate.
                            // DateTime.MinValue on the source means the part was never set, and it
                            // is ignored. References and notes also need the target item to accept
                            // them; flags have no such check.
                            if (loSourceItem.ExternalReferencesModifyDateTime > DateTime.MinValue
                                && loTargetADItem.CanAddExternalReferences())
                            {
                                // As with ModifyDate, equal timestamps keep the target's
                                // references and are reported as skipped.
                                if (loTargetADItem.ExternalReferencesModifyDateTime < loSourceItem.ExternalReferencesModifyDateTime)
                                {
                                    loTargetADItem.ExternalReferencesModifyDateTime = loSourceItem.ExternalReferencesModifyDateTime;
                                    loTargetADItem.ExternalReferencesModifyWinLogin = loSourceItem.ExternalReferencesModifyWinLogin;
                                    loTargetADItem.ExternalReferences = loSourceItem.ExternalReferences;

                                    poResult.SyncExternalReferences.Add(new ItemResultInfo(loSourceItem));
                                }
                                else
                                {
                                    poResult.SkippedExternalReferences.Add(new ItemResultInfo(loSourceItem, "Externe Referenz der Quelle ist nicht neuer"));
                                }
                            }

                            if (loSourceItem.NoteModifyDateTime > DateTime.MinValue
                                && loTargetADItem.CanAddNote())
                            {
                                // Strictly later source note replaces note, login and timestamp
                                // together.
                                if (loTargetADItem.NoteModifyDateTime < loSourceItem.NoteModifyDateTime)
                                {
                                    loTargetADItem.NoteModifyDateTime = loSourceItem.NoteModifyDateTime;
                                    loTargetADItem.NoteModifyWinLogin = loSourceItem.NoteModifyWinLogin;
                                    loTargetADItem.Note = loSourceItem.Note;

                                    poResult.SyncNotes.Add(new ItemResultInfo(loSourceItem));
                                }
                                else
                                {
                                    poResult.SkippedNotes.Add(new ItemResultInfo(loSourceItem, "Notiz in der Quelle ist nicht neuer"));
                                }
                            }

                            if (loSourceItem.AdaptionFlagsModifyDateTime > DateTime.MinValue)
                            {
                                // Flags follow the same strict comparison, so repeated syncs of
                                // unchanged data keep reporting skips.
                                if (loTargetADItem.AdaptionFlagsModifyDateTime < loSourceItem.AdaptionFlagsModifyDateTime)
                                {
                                    loTargetADItem.AdaptionFlagsModifyDateTime = loSourceItem.AdaptionFlagsModifyDateTime;
                                    loTargetADItem.AdaptionFlagsModifyWinLogin = loSourceItem.AdaptionFlagsModifyWinLogin;
                                    loTargetADItem.AdaptionFlags = loSourceItem.AdaptionFlags;


                                    poResult.SyncAdaptionFlags.Add(new ItemResultInfo(loSourceItem));
                                }
                                else
                                {
                                    poResult.SkippedAdaptionFlags.Add(new ItemResultInfo(loSourceItem, "Änderungs-Flags in der Quelle ist nicht neuer"));
                                }
                            }

                        }
                        else
                        {
                            // Fehler bereinigen bei falscher Datentyp-Übernahme bzw. falscher Var wird Fehler gemeldet!
                            poResult.WarningAdaptionNodes.Add(new ItemResultInfo(loSourceItem, "Datentyp in Quelle und Ziel stimmt nicht überein"));
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The node's own Item is used for the warning, so the entry can be recorded
                    // whichever step failed.
                    poResult.WarningAdaptionNodes.Add(new ItemResultInfo(poCurrentNode.Item, ex.Message));
                    moLogger.Error(ex);
                }
            }

            // Recursion covers every branch node, whether or not it was an adaption node, was
            // merged or was skipped as a duplicate.
            if (poCurrentNode is BaseBranchNode)
            {
                foreach (BaseNode loADNode in ((BaseBranchNode)poCurrentNode).Nodes)
                {
                    SyncNodesRec(loADNode, poSourceContainer, poResult);
                }
            }
        }

        /// <summary>
        /// Entry point for adaption merging: walks the source container's whole tree from its root
        /// into this container.
        /// </summary>
        private void SyncAdaptions(Container poSourceContainer, SyncResult poResult)
        {
            SyncNodesRec(poSourceContainer.DocumentTreeHandler.RootNode, poSourceContainer, poResult);
        }

        /// <summary>
        /// Merges the source container's time entries into this container's list, matched by ID.
        /// Without a list here, the source list is assigned and every entry is reported as added.
        /// Otherwise an entry with a matching ID is replaced only if the source ModifyDate is
        /// strictly later. Unmatched entries of poCurrentWinUser are reported as added, and those
        /// of other users as skipped.
        /// </summary>
        private void SyncTimeEntries(Container poContainer, SyncResult poResult, String poCurrentWinUser)
        {
            List<TimeEntriesRecord> loSourceTimeEntryRecords = poContainer.TimeEntryRecords;

            // A null or empty source list leaves this container unchanged.
            if (loSourceTimeEntryRecords != null && loSourceTimeEntryRecords.Count > 0)
            {
                List<TimeEntriesRecord> loTargetTimeEntryRecords = TimeEntryRecords;

                if (loTargetTimeEntryRecords == null)
                {
                    TimeEntryRecords = loSourceTimeEntryRecords;

                    // Immer eine Info setzen, diese sind aber derzeit noch nicht als DGA darstellbar...:
                    foreach (TimeEntriesRecord loSourceTimeEntryRecord in loSourceTimeEntryRecords.ToList())
                    {
                        poResult.SyncTimeEntries.Add(new TimeEntryRecordResultInfo(loSourceTimeEntryRecord, "Eintrag wurde hinzugefügt"));
                    }
                }
                else
                {
                    // The loops iterate ToList snapshots, so replacing or appending entries in
                    // TimeEntryRecords inside them does not disturb the enumeration.
                    foreach (TimeEntriesRecord loSourceTimeEntryRecord in loSourceTimeEntryRecords.ToList())
                    {
                        bool lbExist = false;
                        // lnCount is the position in the target snapshot and indexes
                        // TimeEntryRecords directly. Both must therefore list the entries in the
                        // same order.
                        int lnCount = 0;
                        foreach (TimeEntriesRecord loTargetTimeEntryRecord in loTargetTimeEntryRecords.ToList())
                        {
                            if (loTargetTimeEntryRecord.ID == loSourceTimeEntryRecord.ID)
                            {
                                // Modifydate vergleichen!
                                if (loTargetTimeEntryRecord.ModifyDate < loSourceTimeEntryRecord.ModifyDate)
                                {
                                    // Replaces the whole record object at the matched position
                                    // instead of copying fields.
                                    TimeEntryRecords[lnCount] = loSourceTimeEntryRecord;
                                    poResult.SyncTimeEntries.Add(new TimeEntryRecordResultInfo(loSourceTimeEntryRecord, "Wurde aktualisiert"));
                                }
                                else if (loTargetTimeEntryRecord.ModifyDate >= loSourceTimeEntryRecord.ModifyDate)
                                {
                                    moLogger.Info("SourceDT:  {0} TargetDT: {1}", loSourceTimeEntryRecord.ModifyDate.ToString(), loTargetTimeEntryRecord.ModifyDate.ToString());
                                    // The skipped result carries the target's record, while the
                                    // other results carry the source record.
                                    poResult.SkippedTimeEntries.Add(new TimeEntryRecordResultInfo(loTargetTimeEntryRecord, "Ist-Zeit in der Quelle ist nicht neuer"));
                                }

                                lbExist = true;
                                break;
                            }
                            lnCount++;
                        }

                        if (!lbExist)
                        {
                            // The owner check lowercases both names, so WinUser and
                            // poCurrentWinUser must be non-null.
                            if (loSourceTimeEntryRecord.WinUser.ToLower().Equals(poCurrentWinUser.ToLower()))
                            {
                                poResult.SyncTimeEntries.Add(new TimeEntryRecordResultInfo(loSourceTimeEntryRecord, "Eintrag wurde hinzugefügt"));
                            }
                            else
                            {
                                poResult.SkippedTimeEntries.Add(new TimeEntryRecordResultInfo(loSourceTimeEntryRecord, "Ist-Zeit in der Quelle gehört einem anderen User"));
                            }

                            TimeEntryRecords.Add(loSourceTimeEntryRecord);
                        }
                    }
                }
            }

        }

    }
}
