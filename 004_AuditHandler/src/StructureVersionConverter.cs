/*
 * Brings a loaded container's structure from an older version number up to the latest in a single
 * call. ConvertToLatestVersion first turns old bookmarks stored in the zip, and old item comments,
 * into node notes. It then runs each version step in turn, and each step writes the exact version
 * number that the next check looks for, so the steps chain from 1.0 up to 1.8. The 1.1 to 1.2 step
 * turns individualized paragraphs into adaption paragraph nodes and flags. The 1.2 to 1.3 step
 * deletes repeated adaption paragraphs that sit under the same parent. IsLatestVersion lets a
 * caller decide whether the upgrade is needed at all.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using AuditData;
using ValbeTo;
using AEZip;
using AuditData.TreeNodes;
using AuditData.Handler;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Adaptions;
using AuditData.DatastoreItems.Branches;
using static TorroBex.Handler;
using AuditData.Handler.JumpPoints;

namespace AuditHandler
{
    public partial class StructureVersionConverter
    {
        #region Logger
        static NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        #endregion

        #region Member
        /// <summary>
        /// This must equal the version written by the final step (1.8); if it were higher,
        /// IsLatestVersion would still report false after a full conversion.
        /// </summary>
        private const double _LatestVersion = 1.8;
        public const double IntegritySealVersion = 1.8;
        #endregion

        #region Properties
        public static double LatestVersion { get { return _LatestVersion; } }
        #endregion

        #region Methods
        /// <summary>
        /// Returns false only when the stored version is below LatestVersion, so 1.5 gives false
        /// while 1.8 or a newer 1.9 gives true. A null container or missing metadata throws instead
        /// of returning a value.
        /// </summary>
        public bool IsLatestVersion(Container poContainer)
        {
            bool result = false;
            result = true;
            if (poContainer == null)
            {
                throw new Exception("Es wurde kein Container für die Versionsprüfung angegeben!");
            }
            if (poContainer.MetaData == null)
            {
                throw new Exception("Die Metadaten des angegeben Containers fehlen für eine Versionsprüfung!");
            }
            if (poContainer.MetaData.StructureVersion < LatestVersion)
            {
                return false;
            }
            return result;
        }
        /// <summary>
        /// Expects a container with metadata, because its version is read without a null check. The
        /// two old-format transforms run on every call, whatever the stored version, and before any
        /// version step.
        /// </summary>
        public void ConvertToLatestVersion(BaseZipFile poZip, Container poContainer)
        {
            #region transform old comments
            ConvertOldBookmarksBeforeV1_1(poZip, poContainer);
            ConvertOldCommentsBeforeV1_1(poContainer);
            #endregion
            // These are plain ifs, not else-ifs, so one call walks a 1.0 container through all
            // eight steps: the first step sets 1.1, which then matches the next check, and so on
            // up to 1.8. Exact double equality works here because each step assigns the same
            // literal the next check compares against. A version matching none of these values,
            // such as 1.8 itself, runs no step and leaves DirtyFlag unchanged.
            if (poContainer.MetaData.StructureVersion == 1)
            {
                #region Convert structure Version...
                ConvertV1_0_To_1_1(poContainer);
                #endregion
                // DirtyFlag is set on every step that runs, so an upgraded container is saved
                // again.
                poContainer.DirtyFlag = true;
            }
            if (poContainer.MetaData.StructureVersion == 1.1)
            {
                #region Convert structure Version...
                ConvertV1_1_To_1_2(poContainer);
                #endregion
                poContainer.DirtyFlag = true;
            }
            if (poContainer.MetaData.StructureVersion == 1.2)
            {
                #region Convert structure Version...
                ConvertV1_2_To_1_3(poContainer);
                #endregion
                poContainer.DirtyFlag = true;
            }
            if (poContainer.MetaData.StructureVersion == 1.3)
            {
                #region Convert structure Version...
                ConvertV1_3_To_1_4(poContainer);
                #endregion
                poContainer.DirtyFlag = true;
            }
            if (poContainer.MetaData.StructureVersion == 1.4)
            {
                #region Convert structure Version...
                ConvertV1_4_To_1_5(poContainer);
                #endregion
                poContainer.DirtyFlag = true;
            }
            if (poContainer.MetaData.StructureVersion == 1.5)
            {
                #region Convert structure Version...
                ConvertV1_5_To_1_6(poContainer);
                #endregion
                poContainer.DirtyFlag = true;
            }
            if (poContainer.MetaData.StructureVersion == 1.6)
            {
                #region Convert structure Version...
                ConvertV1_6_To_1_7(poContainer);
                #endregion
                poContainer.DirtyFlag = true;
            }
            if (poContainer.MetaData.StructureVersion == 1.7)
            {
                #region Convert structure Version...
                ConvertV1_7_To_1_8(poContainer);
                #endregion
                poContainer.DirtyFlag = true;
            }
        }
        #endregion 

        /// <summary>
        /// Calls TransformOldComment on every datastore item and skips the loop entirely when no
        /// datastore is available. Any exception reaches the caller, which stops
        /// ConvertToLatestVersion before any version step runs.
        /// </summary>
        private void ConvertOldCommentsBeforeV1_1(Container poContainer)
        {
            try
            {
                if (poContainer.DatastoreAvailable)
                {
                    foreach (AuditData.DatastoreItems.BaseItem loItem in poContainer.DatastoreHandler.GetItems())
                    {
                        loItem.TransformOldComment();
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
        private void ConvertOldBookmarksBeforeV1_1(AEZip.BaseZipFile poZip, Container poContainer)
        {
            // Any exception is caught and dropped. Bookmarks already turned into notes stay that
            // way, the remaining ones are not converted, and the version steps still run.
            try
            {
                // Nothing happens unless the zip still holds the old bookmark tree entry.
                if (ContainerStructure.SpecialEntryExists(poZip, ContainerStructure.SpecialEntries.AE_BookmarkTree))
                {
                    #region Load Old Jumppoints and create new Notes
                    // The entry is read as XML into a GroupJumpPoint, and only its direct children
                    // are visited. A child that is not a TreeJumpPoint gets no target node and is
                    // skipped.
                    foreach (BaseJumpPoint loSubJumpPoint in ((GroupJumpPoint)ValbeTo.XMLFunctions.StringToObject(ContainerStructure.ExtractSpecialEntryString(poZip, ContainerStructure.SpecialEntries.AE_BookmarkTree), typeof(GroupJumpPoint))).Childs)
                    {
                        BaseNode loNode = null;
                        #region get the target node of the old bookmark
                        // The target tree type picks which handler looks up the key; a key that
                        // finds no node leaves loNode null, and that bookmark is skipped.
                        if (loSubJumpPoint is TreeJumpPoint)
                        {
                            TreeJumpPoint loTreeJp = (TreeJumpPoint)loSubJumpPoint;
                            if (loTreeJp.TargetTreeType == TreeJumpPoint.TargetTreeTypes.ClassTree)
                            {
                                loNode = poContainer.ClasstreeHandler.GetNodeByKey(loTreeJp.ADNodeKey);
                            }
                            else if (loTreeJp.TargetTreeType == TreeJumpPoint.TargetTreeTypes.DialogTree)
                            {
                                loNode = poContainer.DialogTreeHandler.GetNodeByKey(loTreeJp.ADNodeKey);
                            }
                            else if (loTreeJp.TargetTreeType == TreeJumpPoint.TargetTreeTypes.DocumentTree)
                            {
                                loNode = poContainer.DocumentTreeHandler.GetNodeByKey(loTreeJp.ADNodeKey);
                            }
                        }
                        #endregion
                        #region convert the specific jumpoint to a new comment
                        if (loNode != null)
                        {
                            // A new note replaces any note already on the target item. It takes
                            // the bookmark text and is stamped with the current time and Windows
                            // user.
                            loNode.Item.Note = new NodeNote();
                            loNode.Item.Note.Text = loSubJumpPoint.Text; ;
                            loNode.Item.NoteModifyDateTime = DateTime.Now;
                            loNode.Item.NoteModifyWinLogin = ApplicationLicense.GetCurrentWinUser();
                            moLogger.Info("Bookmark konvertiert nach 1.1");
                        }
                        #endregion
                    }
                    #endregion
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Replaces the node's adaption list with a fresh one holding one paragraph adaption per
        /// user paragraph, in the same order, copying text and style. An individualization with no
        /// paragraphs gives an empty list.
        /// </summary>
        private void CopyIndividualizationTextToAdaptionNode(BlockIndividualization loOldIndiv, AdaptionParagraphNode loADNewNode)
        {
            loADNewNode.Item.Adaptions = new List<BaseAdaption>();
            foreach (UserParagraph loUserParagraph in loOldIndiv.Paragraphs)
            {
                PargraphAdaption loPAdapt = new PargraphAdaption();
                loPAdapt.Text = loUserParagraph.Text;
                loPAdapt.Style = loUserParagraph.Style;
                loADNewNode.Item.Adaptions.Add(loPAdapt);
            }       
        }

        /// <summary>
        /// Part of the 1.1 to 1.2 step. Each item's individualization is mapped by its position.
        /// Remove only hides the item. Replace hides the item and adds an adaption paragraph
        /// before it. Before adds the paragraph before the item, and After adds it after. In
        /// every case the individualization and its login and date are cleared, so running this
        /// again finds nothing left to convert.
        /// </summary>
        private void ConvertIndividualizationToAdaptions(Container poContainer)
        {
            //1.2
            moLogger.Info("Convert old Individualization to Adaptions...");
            foreach (AuditData.DatastoreItems.BaseItem loItem in poContainer.DatastoreHandler.GetItems())
            {
                // Items without individualized paragraphs are left alone. An individualization
                // whose position is none of the four cases below also stays on the item untouched.
                if (loItem.HasIndividualizedParagraphs())
                {
                    BlockIndividualization loIndiv = loItem.GetIndividualization();
                    if (loIndiv.TextPosition == BlockIndividualization.IndividualTextPositions.Remove)
                    {
                        // A fresh flags object replaces any flags already on the item, and it
                        // takes the individualization's login and date as its own.
                        loItem.AdaptionFlags = new AuditData.TreeNodes.Branches.AdaptionItemFlags();
                        loItem.AdaptionFlags.HideInDocumentFlag = true;
                        loItem.AdaptionFlagsModifyWinLogin = loItem.GetIndividualizationWinLogin();
                        loItem.AdaptionFlagsModifyDateTime = loItem.GetIndividualizationModifyDate();
                        loItem.SetIndividualization(null);
                        loItem.SetIndividualizationWinLogin("");
                        loItem.SetIndividualizationModifyDate(new DateTime());
                    }
                    else if (loIndiv.TextPosition == BlockIndividualization.IndividualTextPositions.Replace)
                    {
                        loItem.AdaptionFlags = new AuditData.TreeNodes.Branches.AdaptionItemFlags();
                        loItem.AdaptionFlags.HideInDocumentFlag = true;
                        loItem.AdaptionFlagsModifyWinLogin = loItem.GetIndividualizationWinLogin();
                        loItem.AdaptionFlagsModifyDateTime = loItem.GetIndividualizationModifyDate();
                        // The new node's own text stays empty; the individualized text goes into
                        // its adaption list further down.
                        AdaptionParagraphNode loADNewNode = (AdaptionParagraphNode)poContainer.DatastoreHandler.CreateNewItem(typeof(AdaptionParagraphItem)).CreateNewDeclarationNode();
                        loADNewNode.Item.Name = "Abschnitt";
                        loADNewNode.Item.Text = "";
                        loADNewNode.Item.ModifyDate = loItem.GetIndividualizationModifyDate();
                        loADNewNode.Item.ModifyWinLogin = loItem.GetIndividualizationWinLogin();
                        BaseBranchNode loParent = loItem.DeclarationNode.ParentNode;
                        int liNodeIndex = 0;
                        // Inserting at the item's own index puts the new node in front of it: an
                        // item at index 2 moves to 3, and the new node takes 2.
                        liNodeIndex = loParent.Nodes.IndexOf(loItem.DeclarationNode);
                        loParent.AddNode(loADNewNode, liNodeIndex);
                        CopyIndividualizationTextToAdaptionNode(loIndiv, loADNewNode);
                        loItem.SetIndividualization(null);
                        loItem.SetIndividualizationWinLogin("");
                        loItem.SetIndividualizationModifyDate(new DateTime());

                    }
                    else if (loIndiv.TextPosition == BlockIndividualization.IndividualTextPositions.Before)
                    {
                        // Works like Replace, except the item keeps its flags and stays visible in
                        // the document.
                        AdaptionParagraphNode loADNewNode = (AdaptionParagraphNode)poContainer.DatastoreHandler.CreateNewItem(typeof(AdaptionParagraphItem)).CreateNewDeclarationNode();
                        loADNewNode.Item.Name = "Abschnitt";
                        loADNewNode.Item.Text = "";
                        loADNewNode.Item.ModifyDate = loItem.GetIndividualizationModifyDate();
                        loADNewNode.Item.ModifyWinLogin = loItem.GetIndividualizationWinLogin(); 
                        BaseBranchNode loParent = loItem.DeclarationNode.ParentNode;
                        int liNodeIndex = 0;
                        liNodeIndex = loParent.Nodes.IndexOf(loItem.DeclarationNode);
                        loParent.AddNode(loADNewNode, liNodeIndex);
                        CopyIndividualizationTextToAdaptionNode(loIndiv, loADNewNode);
                        loItem.SetIndividualization(null);
                        loItem.SetIndividualizationWinLogin("");
                        loItem.SetIndividualizationModifyDate(new DateTime());
                    }
                    else if (loIndiv.TextPosition == BlockIndividualization.IndividualTextPositions.After)
                    {
                        AdaptionParagraphNode loADNewNode = (AdaptionParagraphNode)poContainer.DatastoreHandler.CreateNewItem(typeof(AdaptionParagraphItem)).CreateNewDeclarationNode();
                        loADNewNode.Item.Name = "Abschnitt";
                        loADNewNode.Item.Text = "";
                        loADNewNode.Item.ModifyDate = loItem.GetIndividualizationModifyDate();
                        loADNewNode.Item.ModifyWinLogin = loItem.GetIndividualizationWinLogin(); ;
                        
                        
                        BaseBranchNode loParent = loItem.DeclarationNode.ParentNode;
                        int liNodeIndex = 0;
                        liNodeIndex = loParent.Nodes.IndexOf(loItem.DeclarationNode);
                        // One past the item's index places the new node directly after it: with
                        // the item at 2, the new node goes to 3.
                        liNodeIndex = liNodeIndex + 1;
                        loParent.AddNode(loADNewNode, liNodeIndex);
                        CopyIndividualizationTextToAdaptionNode(loIndiv, loADNewNode);
                        loItem.SetIndividualization(null);
                        loItem.SetIndividualizationWinLogin("");
                        loItem.SetIndividualizationModifyDate(new DateTime());

                    }
                }
            }
        }


        #region ConvertV1_0_To_1_1
        private void ConvertV1_0_To_1_1(Container poContainer)
        {
            // The bookmarks and comments of 1.0 are already turned into notes before this step.
            moLogger.Info("Container-Struktur wird von 1.0 auf 1.1 konvertiert");
            poContainer.MetaData.StructureVersion = 1.1;
        }
        #endregion

        #region ConvertV1_1_To_1_2
        private void ConvertV1_1_To_1_2(Container poContainer)
        {
            moLogger.Info("Container-Struktur wird von 1.1 auf 1.2 konvertiert");
            ConvertIndividualizationToAdaptions(poContainer);
            poContainer.MetaData.StructureVersion = 1.2;
        }
        #endregion

        #region ConvertV1_2_To_1_3

        /// <summary>
        /// Finds adaption paragraph items whose adaption lists serialize to the same XML text and
        /// whose declaration nodes share a parent key. The first item of each such group is kept,
        /// and the later ones are removed from the document tree. A deleted item is never used as
        /// the kept reference.
        /// </summary>
        private void Hotfix17RemoveDuplicateAdaptions(Container poContainer)
        {
            List<AdaptionParagraphItem> loToRemoveItems = new List<AdaptionParagraphItem>();
             List<AdaptionParagraphItem> loAllAPItems = poContainer.DatastoreHandler.GetItems<AdaptionParagraphItem>();
            // A null or empty item list removes nothing.
            if (loAllAPItems != null && loAllAPItems.Count > 0)
            {
                for (int i = 0; i <= loAllAPItems.Count - 1; i++)
                {
                    // An item already marked for removal is not used as a new reference. For
                    // example, with A, B and C equal under one parent, the pass for A marks B and
                    // C, and the later passes for B and C are skipped.
                    if (loAllAPItems[i].DeletedState == false && !loToRemoveItems.Contains(loAllAPItems[i]))
                    {
                        string fullString;
                        fullString = ValbeTo.XMLFunctions.ObjectToString(loAllAPItems[i].Adaptions);
                        for (int i2 = i + 1; i2 <= loAllAPItems.Count - 1; i2++)
                        {
                            string fullString2;
                            fullString2 = ValbeTo.XMLFunctions.ObjectToString(loAllAPItems[i2].Adaptions);
                            if (fullString.Equals(fullString2))
                            {
                                // Equal text alone is not enough: the parent key check keeps equal
                                // adaptions that sit in different places.
                                if (loAllAPItems[i].DeclarationNode.ParentNode.Key.Equals(loAllAPItems[i2].DeclarationNode.ParentNode.Key))
                                {
                                    loToRemoveItems.Add(loAllAPItems[i2]);
                                    moLogger.Info("HOTFIX Open: Doppelte Überarbeitung löschen - Item-Key " + loAllAPItems[i2].Key.ToString());
                                    moLogger.Info("HOTFIX Open: ==============================================================");
                                    moLogger.Info("HOTFIX Open: " + fullString2);
                                    moLogger.Info("HOTFIX Open: ==============================================================");
                                }
                            }
                        }
                    }
                }
                // Both queues are created once and passed to every RemoveNode call, so all
                // removals in this run share them.
                List<BaseNode> loDeleteQueue = new List<BaseNode>();
                List<BaseNode> loFinalQueue = new List<BaseNode>();
                foreach (AdaptionParagraphItem loItem in loToRemoveItems)
                {
                    poContainer.DocumentTreeHandler.RemoveNode(loItem.DeclarationNode, loDeleteQueue, loFinalQueue);
                }
            }
        }
        private void ConvertV1_2_To_1_3(Container poContainer)
        {
            moLogger.Info("Container-Struktur wird von 1.2 auf 1.3 konvertiert");
            Hotfix17RemoveDuplicateAdaptions(poContainer);
            poContainer.MetaData.StructureVersion = 1.3;
        }
        #endregion

        #region ConvertV1_3_To_1_4
        /// <summary>
        /// This step changes no data; only the version number advances, so the chain reaches the
        /// next check.
        /// </summary>
        private void ConvertV1_3_To_1_4(Container poContainer)
        {
            moLogger.Info("Container-Struktur wird von 1.3 auf 1.4 konvertiert");
            poContainer.MetaData.StructureVersion = 1.4;
        }
        #endregion

        #region ConvertV1_4_To_1_5

        private void ConvertV1_4_To_1_5(Container poContainer)
        {
            moLogger.Info("Container-Struktur wird von 1.4 auf 1.5 konvertiert");
            // Looks at chart nodes anywhere under the document tree root. A chart whose parent
            // paragraph has no style name gives that paragraph a fixed style. Paragraphs that
            // already have a style, and charts under other node types, are left alone. A null list
            // goes straight to the version update.
            List<ChartNode> loChartNodes = poContainer.DocumentTreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<ChartNode>();
            if (loChartNodes != null)
            {
                foreach (ChartNode loChartNode in loChartNodes)
                {
                    if (loChartNode.ParentNode is ParagraphNode)
                    {
                        ParagraphNode loParagraphNode = (ParagraphNode)loChartNode.ParentNode;
                        if (string.IsNullOrEmpty(loParagraphNode.Item.StyleName))
                        {
                            loParagraphNode.Item.StyleName = "dorvitec-paragraph-picture2";
                        }
                    }
                }
            }
            poContainer.MetaData.StructureVersion = 1.5;
        }
        #endregion

        #region ConvertV1_5_To_1_6

        private void ConvertV1_5_To_1_6(Container poContainer)
        {
            moLogger.Info("Container-Struktur wird von 1.5 auf 1.6 konvertiert");
            poContainer.DatastoreHandler.GetItems<AuditData.DatastoreItems.ClassElements.BaseClassVariableItem>();
            poContainer.MetaData.StructureVersion = 1.6;
        }
        #endregion

        #region ConvertV1_6_To_1_7

        private void ConvertV1_6_To_1_7(Container poContainer)
        {
            moLogger.Info("Container-Struktur wird von 1.6 auf 1.7 konvertiert");
            poContainer.DatastoreHandler.GetItems<AuditData.DatastoreItems.ClassElements.BaseClassVariableItem>();
            poContainer.MetaData.StructureVersion = 1.7;
        }
        #endregion

        #region ConvertV1_7_To_1_8

        private void ConvertV1_7_To_1_8(Container poContainer)
        {
            moLogger.Info("Container-Struktur wird von 1.7 auf 1.8 konvertiert");
            // Only the version number moves here; 1.8 is the value LatestVersion expects, so this
            // ends the chain.
            poContainer.MetaData.StructureVersion = 1.8;
        }
        #endregion
    }
}
