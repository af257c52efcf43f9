using ValbeTo;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.Handler.JumpPoints;
using AuditData.Serializer;
using AuditData.TreeNodes.ClassElements;
using ExpressionEvaluator;
using ExpressionEvaluator.Deklarations.Classes;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Xml.Serialization;

namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// BasisKlasse für "Knoten-Typen". Stellt jegliche Funktionalität für den Aufbau von Tree-Stukturen
    /// </summary>
    [Serializable]
    [XmlInclude(typeof(ChapterNode))]
    [XmlInclude(typeof(PropertyOverloadTextNode))]
    [XmlInclude(typeof(ScreenNode))]
    [XmlInclude(typeof(SegmentNode))]
    [XmlInclude(typeof(ParagraphNode))]
    [XmlInclude(typeof(BaseTreeRootNode))]
    [XmlInclude(typeof(IfNode))]
    [XmlInclude(typeof(ElseNode))]
    [XmlInclude(typeof(ClassNode))]
    [XmlInclude(typeof(StructurePositionMarkerNode))]
    [XmlInclude(typeof(AdaptionParagraphNode))]
    [XmlInclude(typeof(TableCellNode))]
    [XmlInclude(typeof(TableNode))]
    [XmlInclude(typeof(TableRowNode))]
    [XmlInclude(typeof(ListNode))]
    [XmlInclude(typeof(ChartNode))]
    [XmlInclude(typeof(ChartSeriesNode))]
    [XmlInclude(typeof(ChartDatapointNode))]
    [XmlInclude(typeof(TocNode))]
    [XmlInclude(typeof(TofNode))]
    [XmlInclude(typeof(Contents.ImageNode))]
    [XmlInclude(typeof(BlockLabelNode))]
    [XmlInclude(typeof(OverloadStyleNode))]
    [XmlInclude(typeof(DocumentStyleOverloadNode))]
    [XmlInclude(typeof(SectionNode))]
    [SuppressMessage("Naming", "CA1710:Identifiers should have correct suffix", Justification = "behalte Basisklasse bei")]
    public abstract class BaseBranchNode : BaseNode
    {
        #region Fields

        #endregion Fields

        #region Constructors

        /// <summary>
        ///  Default-Konstruktor
        /// </summary>
        protected BaseBranchNode()
        {
            
        }

        #endregion Constructors

        #region Enums

        /// <summary>
        /// Bestimmt die unterschiedlichen Werte auf die ein Branch geprüft werden kann
        /// </summary>
        public enum BranchValuesTypes
        {
            /// <summary>
            /// Wert gesetzt
            /// </summary>
            ReporterAssigned,
            /// <summary>
            /// Wert nicht gesetzt
            /// </summary>
            NotAssigned,
            /// <summary>
            /// Optionaler Wert gesetzt
            /// </summary>
            OptionalAssigned,
            /// <summary>
            /// Importierter Wert gesetzt
            /// </summary>
            ImportAssigned,
            /// <summary>
            /// Inaktive Werte
            /// </summary>
            Inactive
        }

        /// <summary>
        /// Bestimmt den Vollständigkeitsstatus eines Branches
        /// </summary>
        public enum BranchCompleteTypes
        {
            /// <summary>
            /// Branch nicht vollständig
            /// </summary>
            NotCompleted,
            /// <summary>
            /// Branch vollständig
            /// </summary>
            Completed,
            /// <summary>
            /// Branch vollständig, enthält optionale Variablen
            /// </summary>
            CompletedWithOptionals,
            /// <summary>
            /// Branch vollständig, enthält importierte Variablen
            /// </summary>
            CompletedWithImports,
        }
        #endregion Enums

        #region Properties
        /// <summary>
        /// KeyedCollection, die alle Kindknoten beinhaltet
        /// </summary>
        private KeyedCollectionEx<Guid, BaseNode> _Nodes = new KeyedCollectionEx<Guid, BaseNode>(delegate(BaseNode poBaseNode) { return poBaseNode.Key; });
        /// <summary>
        /// KeyedCollection, die alle Kindknoten beinhaltet
        /// </summary>
        public KeyedCollectionEx<Guid, BaseNode> Nodes
        {
            get { return _Nodes; }
            // Replacing the collection does not update ParentNodeRefHandler on the new children.
            // Those links are set only by the add methods.
            set { _Nodes = value; }
        }

        #endregion Properties

        #region Methods Documentgeneration

        /// <summary>
        /// DOM-Erstellung für den Node gemäß den Elementen der Liste
        /// </summary>
        /// <param name="pbIgnoreSwitches">positionsabhängige Elemente werden ignoriert</param>
        /// <param name="poDOM">das DOM-Dokument, in welches der Node geschrieben wird</param>
        /// <param name="poParentStructureContainer">der StructureContainer, in den das DOM-Element geschrieben wird</param>
        /// <param name="poBlock">der Block, dessen Child das DOM-Element wird</param>
        /// <param name="pbBuildClassElementsAsTextReferences">ClassVariablen und Klassen werden nicht aufgelöst sondern bleiben Referenzen</param>
        /// <param name="poMarkupNodes">alle Nodes, die für das Markup im Content während der Erstellung des Contents nachgelagert behandelt werden müssen</param>
        /// <param name="poADNodeStopType">wenn gefüllt: wird der Baum bis zu diesem Node-Typ ignoriert</param>
        public abstract void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes = null, Type poADNodeStopType = null);

        /// <summary>
        /// Stil-Attribute für DOCX (Formatvorlage) und HTML (CSS-Klasse) mit demselben Namen
        /// </summary>
        protected static lanneTec.Document.Generators.Attributes.Attribute[] GetStyleAttributes(string psStyleName)
        {
            return new lanneTec.Document.Generators.Attributes.Attribute[] { new lanneTec.Document.Generators.Attributes.DOCXStyle(psStyleName), new lanneTec.Document.Generators.Attributes.HTMLStyle(psStyleName) };
        }

        /// <summary>
        /// true, wenn der Knoten über seine Anpassungs-Flags im Dokument ausgeblendet ist
        /// </summary>
        protected bool IsHiddenInDocument()
        {
            return Item != null && Item.HasAdaptionFlags() && Item.AdaptionFlags.HideInDocumentFlag;
        }

        /// <summary>
        /// Schreibt einen Text mit Wert-Verweisen (&lt;WERT:Key|Format&gt;) zeilenweise in den Absatz.
        /// Die Verweise werden zu ihren formatierten Werten aufgelöst, oder bleiben als Verweis stehen,
        /// wenn pbBuildClassElementsAsTextReferences gesetzt ist.
        /// </summary>
        protected void AddTextWithValueReferences(ParagraphBlock poParagraph, string psText, bool pbBuildClassElementsAsTextReferences, System.Drawing.Color poColor)
        {
            string lsText = psText ?? "";

            if (!pbBuildClassElementsAsTextReferences)
            {
                lsText = System.Text.RegularExpressions.Regex.Replace(lsText, "<WERT:.+?>", loMatch =>
                {
                    string[] larrComponents = loMatch.Value.Split('|');
                    string lsFormat = larrComponents.Length > 1 ? larrComponents[1].Substring(0, larrComponents[1].Length - 1) : "";
                    Guid loKey;
                    if (Guid.TryParse(larrComponents[0].Substring(6).TrimEnd('>'), out loKey) && RootNode != null && RootNode.Tree != null)
                    {
                        if (RootNode.Tree.GetDatastoreHandler().GetItemByKey(loKey) is BaseClassElementItem loItem)
                        {
                            return loItem.ValueFormatedString(lsFormat);
                        }
                    }
                    return "{Ungültige Referenz}";
                });
            }

            string[] larrLines = lsText.Replace("\r\n", "\r").Replace("\n", "\r").Split('\r');
            for (int liLine = 0; liLine < larrLines.Length; liLine++)
            {
                if (!string.IsNullOrEmpty(larrLines[liLine]))
                {
                    poParagraph.AddElement(new lanneTec.Elements.TextPart(larrLines[liLine], poColor, false));
                }
                if (liLine < larrLines.Length - 1)
                {
                    poParagraph.AddElement(new lanneTec.Elements.LineFeed());
                }
            }
        }

        /// <summary>
        /// Schreibt eine Marginalie (Titel und Text) als eigenen Absatz in der Kommentar-Formatvorlage; ohne Inhalt wird nichts geschrieben
        /// </summary>
        protected void BuildMarginalieDOM(string psTitle, string psText, bool pbBuildClassElementsAsTextReferences, StructureContainer poParentStructureContainer)
        {
            if (string.IsNullOrWhiteSpace(psTitle) && string.IsNullOrWhiteSpace(psText))
            {
                return;
            }

            ParagraphBlock loParagraph = new ParagraphBlock(GetStyleAttributes(DocumentBuilder.StyleMapping.DefaultStyleCommentProperty));
            AddTextWithValueReferences(loParagraph, ((psTitle ?? "") + "\n" + (psText ?? "")).Trim(), pbBuildClassElementsAsTextReferences, GetIndividualizationColor());
            poParentStructureContainer.AddBlock(loParagraph);
        }

        /// <summary>
        /// Farbe für individualisierten Text: in der farbigen Vorschau die Individualisierungs-Farbe, sonst Schwarz
        /// </summary>
        protected static System.Drawing.Color GetIndividualizationColor()
        {
            return DocumentBuilder.ColorizeVariablesAndFunctions ? GlobalSettings.DocumentBuilder.ColorTextIndividualization : System.Drawing.Color.Black;
        }

        /// <summary>
        /// DOM-Erstellung für die Absätze einer Block-Individualisierung; jeder Benutzer-Absatz wird ein eigener Absatz
        /// im StructureContainer (mit seiner Formatvorlage, sonst der Standard-Absatz-Formatvorlage)
        /// </summary>
        /// <param name="poIndividualization">die Individualisierung des Blocks</param>
        /// <param name="pbBuildClassElementsAsTextReferences">Wert-Verweise werden nicht aufgelöst sondern bleiben Referenzen</param>
        /// <param name="poDOM">das DOM-Dokument</param>
        /// <param name="poParentStructureContainer">der StructureContainer, in den die Absätze geschrieben werden</param>
        protected void BuildIndivdualizationDOM(BlockIndividualization poIndividualization, bool pbBuildClassElementsAsTextReferences, DOM poDOM, StructureContainer poParentStructureContainer)
        {
            if (poIndividualization.Paragraphs == null)
            {
                return;
            }

            foreach (UserParagraph loUserParagraph in poIndividualization.Paragraphs)
            {
                BuildMarginalieDOM(loUserParagraph.MarginalieTitle, loUserParagraph.MarginalieText, pbBuildClassElementsAsTextReferences, poParentStructureContainer);

                string lsStyle = string.IsNullOrWhiteSpace(loUserParagraph.Style) ? DocumentBuilder.StyleMapping.DefaultStyleParagraphNode : loUserParagraph.Style;
                ParagraphBlock loParagraph = new ParagraphBlock(GetStyleAttributes(lsStyle));
                AddTextWithValueReferences(loParagraph, loUserParagraph.Text, pbBuildClassElementsAsTextReferences, GetIndividualizationColor());
                poParentStructureContainer.AddBlock(loParagraph);
            }
        }

        /// <summary>
        /// Baut einen Block mit seiner Individualisierung: deren Text vor (Before, Replace) oder nach (After)
        /// dem Block; bei Replace und Remove entfällt der Block selbst (poBuildBlock)
        /// </summary>
        protected void BuildIndividualizedBlockDOM(BlockIndividualization poIndividualization, bool pbBuildClassElementsAsTextReferences, DOM poDOM, StructureContainer poParentStructureContainer, Action poBuildBlock)
        {
            if (poIndividualization != null && (poIndividualization.TextPosition == BlockIndividualization.IndividualTextPositions.Before || poIndividualization.TextPosition == BlockIndividualization.IndividualTextPositions.Replace))
            {
                BuildIndivdualizationDOM(poIndividualization, pbBuildClassElementsAsTextReferences, poDOM, poParentStructureContainer);
            }

            if (poIndividualization == null || (poIndividualization.TextPosition != BlockIndividualization.IndividualTextPositions.Replace && poIndividualization.TextPosition != BlockIndividualization.IndividualTextPositions.Remove))
            {
                poBuildBlock();
            }

            if (poIndividualization != null && poIndividualization.TextPosition == BlockIndividualization.IndividualTextPositions.After)
            {
                BuildIndivdualizationDOM(poIndividualization, pbBuildClassElementsAsTextReferences, poDOM, poParentStructureContainer);
            }
        }

        /// <summary>
        /// Liefert den gesamten Text des Knotens; dabei werden alle untergeordneten Knoten verschmolzen. poBlock ist
        /// der Block, in den der Knoten gebaut wird (eine Zelle in eine Tabellenzeile), sonst null
        /// </summary>
        protected string GetFullText(string psTempPath, string psExcelChartSystemTemplatesPath, string psExcelChartCustomTemplatesPath, bool pbIgnoreSwitches, bool pbBuildClassElementsAsTextReferences, Block poBlock)
        {
            DOM loDOM = new DOM(psTempPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath, psTempPath, "preview_", new lanneTec.Document.Renderers.PlainTextRenderer(), new obmeNex.Renderers.NullRenderer());
            StructureContainer loContainer = new StructureContainer();
            if (poBlock != null)
            {
                loContainer.AddBlock(poBlock);
            }
            BuildDOM(pbIgnoreSwitches, loDOM, loContainer, poBlock, pbBuildClassElementsAsTextReferences, null);
            return loContainer.GetPlainText();
        }

        /// <summary>
        /// Baut die Kindknoten in den übergebenen Block: Zweige mit Container und Block, Inhalte in den Block
        /// </summary>
        protected void BuildChildNodesDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes)
        {
            foreach (BaseNode loNode in Nodes)
            {
                if (loNode is BaseBranchNode)
                {
                    ((BaseBranchNode)loNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                }
                else if (loNode is Contents.BaseContentNode)
                {
                    ((Contents.BaseContentNode)loNode).BuildDOM(poDOM, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                }
            }
        }

        #endregion Methods Documentgeneration

        #region Methods NodeHandling
        /// <summary>
        /// Sucht im Tree nach Nodes, welche die übergebenen Texte enthalten
        /// </summary>
        /// <param name="psTempPath">Temporäres Verzeichnis für interne Verarbeitung</param>
        /// <param name="psText">Text, nach dem gesucht wird</param>
        /// <param name="pbSearchInKeys">schlägt auch im internen Key nach (kostet Zeit)</param>
        /// <param name="pbSearchInTextProperties">schlägt auch in den Properties nach, die Texte enthalten (kostet Zeit)</param>
        /// <param name="rsFindText">das findende Textstück wird diesem Property oder Return-Parameter übergeben</param>
        public override bool CorrespondsSearchText(string psTempPath, string psText, bool pbSearchInKeys, bool pbSearchInTextProperties, ref string rsFindText)
        {
            bool rbResult = false;

            rbResult = base.CorrespondsSearchText(psTempPath, psText, pbSearchInKeys, pbSearchInTextProperties, ref rsFindText);

            if (rbResult)
            {
                return true;
            }
            else
            {
                // Overload-Texte werden in der DOM-Generierung aufgelöst
                // es wird nur auf Text reagiert
                if (!(this is PropertyOverloadTextNode))
                {
                    string lsText = psText;

                    if (pbSearchInTextProperties)
                    {
                        // Only the overload text of the branch is searched here. Child nodes are
                        // not searched by this override.
                        string lsFindText = this.OverloadText();

                        // IndexOf returns -1 when the text is not found, so adding 1 and checking
                        // for > 0 means "found anywhere", including at position 0.
                        if (lsFindText.IndexOf(lsText, StringComparison.OrdinalIgnoreCase) + 1 > 0)
                        {
                            rsFindText = lsFindText;
                            return true;
                        }
                    }
                }
            }

            return rbResult;
        }

        /// <summary>
        /// Löscht den Knoten aus der Nodes-Collection
        /// </summary>
        /// <param name="poKey">der Key des Nodes, der gelöscht werden soll</param>
        public virtual void RemoveFromNodesCollection(Guid poKey)
        {
            Logging.TraceEnterMethods();

            // Removing only unlinks the child from this collection. Its parent reference and flat
            // orders are not updated here.
            this.Nodes.Remove(poKey);

            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Gibt für einen zu verwendenden Element-Namen den passenden ChildNamePostfix
        /// </summary>
        /// <param name="psNameToUse">der gewünschte Name</param>
        /// <returns>der ChildElementNamePostfix oder "", wenn der Name ok ist</returns>
        [SuppressMessage("Design", "CA1031:Do not catch general exception types", Justification = "Stehts mit einem Postfix versehen bei Fehlern")]

        public string GetElementChildNamePostfix(string psNameToUse)
        {
            int liIndex = 1; // bei 1. Durchlauf 1 anhängen
            while (true)
            {
                // Names are compared trimmed and upper-cased, so "Abc " and "ABC" clash. The
                // suffix is counted upward until a free name is found: with ABC and ABC_2 taken,
                // the result is "_3".
                string lsNameToUse = psNameToUse.Trim().ToUpper();

                if (liIndex > 1)
                {
                    lsNameToUse = lsNameToUse + "_" + liIndex.ToString();
                }

                bool lbNameFound = false;

                foreach (BaseNode leChildNode in this.Nodes)
                {
                    // The ?? has no effect because ToUpper never returns null. A child with a null
                    // Name throws here instead.
                    if ((leChildNode.Item.Name.ToUpper() ?? "") == (lsNameToUse ?? ""))
                    {
                        liIndex++;
                        lbNameFound = true;
                        break;
                    }
                }

                if (lbNameFound == false)
                {
                    break;
                }
            }

            // Index 1 means the plain name was free, so no postfix is needed. Index 1 itself is
            // never used as a suffix; the first clash yields "_2".
            if (liIndex == 1)
            {
                return "";
            }
            else
            {
                return "_" + liIndex.ToString();
            }
        }

        /// <summary>
        /// Liefert die ChildNode-Referenz über deren Key zurück
        /// </summary>
        /// <param name="poNodeKey">der Node-Key</param>
        /// <returns>die ChildNode-Referenz</returns>
        public BaseNode GetChildByNodeKey(Guid poNodeKey)
        {
            BaseNode leResult = null;
            leResult = null;

            foreach (BaseNode nodeCheck in this.Nodes)
            {
                if (nodeCheck.Key.Equals(poNodeKey))
                {
                    return nodeCheck;
                }
            }

            return leResult;
        }

        /// <summary>
        /// Prüft alle Childs auf den übergebenen Typ und fügt sie in eine Liste
        /// </summary>
        /// <typeparam name="T">der generische Typ</typeparam>
        /// <returns>die Liste mit dem Inhalt</returns>
        public List<T> GetChildNodesByType<T>() where T : BaseNode
        {
            List<T> leNodeList = new List<T>();

            foreach (BaseNode chNode in this.Nodes)
            {
                if (chNode is T)
                {
                    leNodeList.Add((T)chNode);
                }
            }

            // An empty result is returned as null, not as an empty list, so callers must check for
            // null. The same applies to both recursive searches below.
            if (leNodeList.Count > 0)
            {
                return leNodeList;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// findet im Baum nach Elementen, die nach System-Variablen suchen
        /// wird im DOM-Layout eingesetzt
        /// </summary>
        /// pbOnlyTrueSwitched: nur True-Schaltzweige werden berücksichtigt
        /// <returns>Liste der Elemente</returns>
        public List<T> GetFirstChildNodesByTypeRecursivly<T>(bool pbOnlyTrueSwitched = false) where T : BaseNode
        {
            List<T> rlResult = new List<T>();

            foreach (BaseNode chNode in this.Nodes)
            {
                // This stops at the first match on each path: a child of type T is not searched
                // further, even if it is a branch.
                if (chNode is T gtChild)
                {
                    rlResult.Add(gtChild);
                }
                else if (chNode is BaseBranchNode loBranchNode) // Switches können Gruppen enthalten
                {
                    // With pbOnlyTrueSwitched set, a false If or Else result cuts off the whole
                    // subtree.
                    if (loBranchNode is IfNode loIfNode)
                    {
                        if (!pbOnlyTrueSwitched || loIfNode.Item.GetIfResult())
                        {
                            List<T> lltResultList = loBranchNode.GetFirstChildNodesByTypeRecursivly<T>(pbOnlyTrueSwitched);

                            if (lltResultList != null)
                            {
                                rlResult.AddRange(lltResultList);
                            }
                        }
                    }
                    else if (loBranchNode is ElseNode loElseNode)
                    {
                        if (!pbOnlyTrueSwitched || loElseNode.GetElseResult())
                        {
                            List<T> lltResultList = loBranchNode.GetFirstChildNodesByTypeRecursivly<T>(pbOnlyTrueSwitched);

                            if (lltResultList != null)
                            {
                                rlResult.AddRange(lltResultList);
                            }
                        }
                    }
                    else
                    {
                        List<T> lltResultList = loBranchNode.GetFirstChildNodesByTypeRecursivly<T>(pbOnlyTrueSwitched);
                        if (lltResultList != null)
                        {
                            rlResult.AddRange(lltResultList);
                        }
                    }
                }
            }

            if (rlResult.Count > 0)
            {
                return rlResult;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// findet im Baum nach Elementen, die nach System-Variablen suchen
        /// wird im DOM-Layout eingesetzt
        /// </summary>
        /// <param name="pbOnlyTrueSwitched">nur True-Schaltzweige werden berücksichtigt</param>
        /// <param name="pbIncludeFunctionParams">schaut auch in FunktionsAufrufe rein</param>
        /// <param name="pbIncludeIfParams">schaut auch in WennDann-Bedingungen rein</param>
        /// <param name="poIgnorePathTypes">ignoriert Pfade gemäß des ADNode-Types (es wird dann auch nicht weiterverfolgt bei Rekursion)</param>
        /// <returns>Liste mit der gewünschten Collection</returns>
        public List<T> GetAllChildNodesByTypeRecursivly<T>(bool pbOnlyTrueSwitched = false, bool pbIncludeFunctionParams = false, bool pbIncludeIfParams = false, Type[] poIgnorePathTypes = null) where T : BaseNode
        {
            // Only an exact runtime type match is skipped; subclasses of an ignored type are still
            // searched. The check runs on entry, so this node itself can be skipped.
            if (poIgnorePathTypes != null) // bestimmte Pfade ignorieren
            {
                foreach (Type loIgnoreType in poIgnorePathTypes)
                {
                    if (this.GetType().Equals(loIgnoreType))
                    {
                        return null;
                    }
                }
            }

            List<T> rlResult = new List<T>();

            foreach (BaseNode chNode in Nodes)
            {
                // Unlike the first-level search, a match is still searched into, so nested nodes
                // of type T are found too.
                if (chNode is T)
                {
                    rlResult.Add((T)chNode);
                }

                if (pbIncludeFunctionParams) // bei ja in Parametern einer Funktion rein
                {
                    if (chNode is ClassElements.BaseClassFunctionNode)
                    {
                        ClassElements.BaseClassFunctionNode leFunctionNode = (ClassElements.BaseClassFunctionNode)chNode;
                        BaseClassFunctionItem leFunctionItem = (BaseClassFunctionItem)leFunctionNode.Item;

                        if (leFunctionItem.ParameterTreeHandler != null)
                        {
                            // The root of the parameter tree is searched, but the root node itself
                            // is never added. The same options are passed on, so nested function
                            // calls are searched as well.
                            if (leFunctionItem.ParameterTreeHandler.RootNode.Nodes.Count > 0)
                            {
                                rlResult.AddRange(leFunctionItem.ParameterTreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<T>(
                                    pbOnlyTrueSwitched, pbIncludeFunctionParams, pbIncludeIfParams, poIgnorePathTypes) ?? new List<T>());
                            }
                        }
                    }
                }

                if (pbIncludeIfParams)
                {
                    if (chNode is IfNode leIfNode)
                    {
                        BaseClassFunctionItem leItem = leIfNode.Item;
                        if (leItem.ParameterTreeHandler != null)
                        {
                            if (leItem.ParameterTreeHandler.RootNode.Nodes.Count > 0)
                            {
                                rlResult.AddRange(leItem.ParameterTreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<T>(
                                    pbOnlyTrueSwitched, pbIncludeFunctionParams, pbIncludeIfParams, poIgnorePathTypes) ?? new List<T>());
                            }
                        }
                    }
                }

                if (chNode is BaseBranchNode lbChildBranchNode) // Switches können Gruppen enthalten
                {
                    if (lbChildBranchNode is IfNode loIfNode)
                    {
                        if (!pbOnlyTrueSwitched || loIfNode.Item.GetIfResult())
                        {
                            List<T> lltResultList = lbChildBranchNode.GetAllChildNodesByTypeRecursivly<T>(pbOnlyTrueSwitched,
                                pbIncludeFunctionParams, pbIncludeIfParams, poIgnorePathTypes);
                            if (lltResultList != null)
                            {
                                rlResult.AddRange(lltResultList);
                            }
                        }
                    }
                    else if (lbChildBranchNode is ElseNode loElseNode)
                    {
                        if (!pbOnlyTrueSwitched || loElseNode.GetElseResult())
                        {
                            List<T> lltResultList = lbChildBranchNode.GetAllChildNodesByTypeRecursivly<T>(pbOnlyTrueSwitched,
                                pbIncludeFunctionParams, pbIncludeIfParams, poIgnorePathTypes);
                            if (lltResultList != null)
                            {
                                rlResult.AddRange(lltResultList);
                            }
                        }
                    }
                    else
                    {
                        List<T> lltResultList = lbChildBranchNode.GetAllChildNodesByTypeRecursivly<T>(pbOnlyTrueSwitched,
                            pbIncludeFunctionParams, pbIncludeIfParams, poIgnorePathTypes);
                        if (lltResultList != null)
                        {
                            rlResult.AddRange(lltResultList);
                        }
                    }
                }
            }

            if (rlResult.Count > 0)
            {
                return rlResult;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Fügt den übergebenen Knoten in die Knoten-Liste ein
        /// </summary>
        /// <param name="poBaseNode">Knoten, der hinzugefügt werden soll</param>
        /// <param name="plIndex">Index, an der der Knoten angefügt wird, '-1' bedeutet ans Ende</param> 
        public virtual void AddToNodesCollection(BaseNode poBaseNode, long plIndex = -1)
        {
            Logging.TraceEnterMethods();

            // A missing key is replaced with a new Guid. The collection is keyed by Key, so a node
            // must have a key before it is added.
            if (poBaseNode.Key == Guid.Empty)
            {
                poBaseNode.Key = Guid.NewGuid();
            }
            // Unlike AddNode, this method neither checks AppendAllowed nor sets RootNode or
            // recalculates orders. It only links the node to its parent and stores it.
            poBaseNode.ParentNodeRefHandler = new ParentNodeRefHandler()
            {
                Reference = new KeyValuePair<Guid, BaseBranchNode>(Key, this)
            };

            if (plIndex == -1)
            {
                Nodes.Add(poBaseNode);
            }
            else if ((int)plIndex <= Nodes.Count)
            {
                Nodes.Insert((int)plIndex, poBaseNode);
            }
            else
            {
                Nodes.Add(poBaseNode);
            }
            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Gibt den Overload-Text unter dem aktiven Knoten zurück (wenn der aktive Knoten ein Overload-Knoten ist, wird der enthaltene Text zurückgegeben).
        /// </summary>
        public string OverloadText()
        {
            string lsResult = null;
            lsResult = "";
            if (this.Item != null)
            {
                lsResult = this.Item.Text;

                if (this is PropertyOverloadTextNode)
                {
                    lsResult = ((PropertyOverloadTextNode)this).GetFullOverloadText("", "", "");
                }
                else
                {
                    // findet den ersten Overload-Text im direkten Pfad
                    foreach (BaseNode chNode in this.Nodes)
                    {
                        if (chNode is PropertyOverloadTextNode)
                        {
                            lsResult = ((PropertyOverloadTextNode)chNode).OverloadText();
                        }
                    }
                }
            }

            return lsResult;
        }

        public BranchCompleteTypes IsBranchValuesCompleted(bool pbIgnoreOverloadTextBranchesOnDialogtree = false)
        {
            bool llFoundOptional = false;
            bool llFoundImports = false;

            // A branch without an Item is always reported as not completed, whatever its children
            // hold.
            if(this.Item == null)
            {
                return BranchCompleteTypes.NotCompleted;
            }

            List<ClassElements.BaseClassElementNode> loClassElements = null;

            if (pbIgnoreOverloadTextBranchesOnDialogtree && this.RootNode is DialogTreeRootNode)
            {
                // In the dialog tree, overload-text branches are skipped and If conditions are not
                // searched for parameters. In all other trees, both function and If parameters are
                // included.
                loClassElements = this.GetAllChildNodesByTypeRecursivly<ClassElements.BaseClassElementNode>(true, true, false, new Type[] { typeof(PropertyOverloadTextNode) });
            }
            else
            {
                // Only true-switched paths are searched, so questions in a false If or Else branch
                // never block completion.
                loClassElements = this.GetAllChildNodesByTypeRecursivly<ClassElements.BaseClassElementNode>(true, true, true);
            }
            if (loClassElements != null)
            {
                foreach (BaseClassElementNode clNode in loClassElements)
                {
                    // ist ein Bezug auf eine externe Klasse; dort wird ignoriert, weil diese wiederum auf vollständigkeit geprüft wird
                    if (clNode is BaseClassVariableNode) // Variablen enthalten Werte, bei Klassen müssen Sub-Werte geprüft werden
                    {
                        // The cast runs before the null check below, so a null Item gives a null
                        // loItem. The check that follows then returns NotCompleted.
                        BaseClassVariableItem loItem = (BaseClassVariableItem)clNode.Item;

                        if (clNode.Item == null)
                        {
                            return BranchCompleteTypes.NotCompleted;
                        }

                        if (!loItem.IsAssigned)
                        {
                            // An unanswered optional variable does not block completion. It only
                            // marks the result as CompletedWithOptionals.
                            if (loItem.IsOptional())
                            {
                                llFoundOptional = true;
                                continue;
                            }

                            return BranchCompleteTypes.NotCompleted;
                        }
                        else
                        {
                            if (loItem.IsImportAssigned)
                            {
                                llFoundImports = true;
                            }
                        }
                    }
                    else if (clNode is BaseClassFunctionNode)
                    {
                        BaseClassFunctionItem loFunctionItem = (BaseClassFunctionItem)clNode.Item;

                        if (clNode.Item == null)
                        {
                            return BranchCompleteTypes.NotCompleted;
                        }

                        if (!loFunctionItem.IsParamVariablesCompleted())
                        {
                            return BranchCompleteTypes.NotCompleted;
                        }
                    }
                }
            }

            // Only the first level of IfNodes on active paths is checked here; deeper IfNodes are
            // found through the variable search above. An IfNode with a null Item counts as not
            // completed.
            List<IfNode> loIfNodes = this.GetFirstChildNodesByTypeRecursivly<IfNode>(true);
            if (loIfNodes != null)
            {
                foreach (IfNode ifNode in loIfNodes)
                {
                    IfItem loIfItem = ifNode.Item;

                    if (loIfItem != null)
                    {
                        if (loIfItem.IsParamVariablesCompleted())
                        {
                            continue;
                        }
                    }
                    return BranchCompleteTypes.NotCompleted;
                }
            }

            // Imports take priority over optionals when both are present, so the result is then
            // CompletedWithImports.
            if (llFoundImports)
            {
                return BranchCompleteTypes.CompletedWithImports;
            }

            if (llFoundOptional)
            {
                return BranchCompleteTypes.CompletedWithOptionals;
            }

            return BranchCompleteTypes.Completed;
        }

        /// <summary>
        /// neuen Knoten dem Baum hinzufügen
        /// </summary>
        /// <param name="poNewADNode">Knoten, der hinzugefügt wird</param>
        /// <returns>Rückgabe des hinzugefügten Knotens</returns>
        public BaseNode AddNode(BaseNode poNewADNode)
        {
            return AddNode(poNewADNode, this.Nodes.Count);
        }

        /// <summary>
        /// neuen Knoten dem Baum hinzufügen
        /// </summary>
        /// <param name="poNewADNode">Knoten, der hinzugefügt wird</param>
        /// <param name="piIndex">Knoten wird an diese Stelle eingefügt</param>
        /// <returns>Rückgabe des hinzugefügten Knotens</returns>
        public BaseNode AddNode(BaseNode poNewADNode, int piIndex)
        {
            Logging.TraceEnterMethods();

            // ItemRefHandler is read before the null check on poNewADNode, so a null argument
            // throws NullReferenceException here instead of the message below.
            if (poNewADNode.ItemRefHandler == null)
            {
                throw new Exception("Node enthält keine Referenz auf ein Item!");
            }

            if (this.Key == Guid.Empty)
            {
                throw new Exception("Key im Parent ist nicht gesetzt!");
            }

            if (poNewADNode == null)
            {
                throw new Exception("Neue Node ist nicht gesetzt");
            }

            if(!AppendAllowed(poNewADNode.GetType()))
            {
                throw new Exception("NodeTyp ist nicht erlaubt!");
            }

            // Unlike AddToNodesCollection, this method does not create a missing key. The caller
            // must set the key before adding.
            if (poNewADNode.Key == Guid.Empty)
            {
                throw new Exception("Kein Node-Key gesetzt!");
            }

            // The new node takes this branch's root before the insert so that RecalcOrders runs on
            // the right tree. Only the node itself gets the root here; any children it already has
            // are not updated by this code.
            poNewADNode.RootNode = RootNode;
            poNewADNode.SetParentNodeRrefHandler(this);
            // piIndex must lie between 0 and Nodes.Count, otherwise Insert throws. The
            // one-argument overload passes Count, which appends the node.
            this.Nodes.Insert(piIndex, poNewADNode);
            // Flat orders are recalculated after every insert, so later FlatTreeOrder values stay
            // consecutive.
            poNewADNode.RootNode.Tree.RecalcOrders();

            BaseNode loResult = poNewADNode;

            Logging.TraceLeaveMethods();

            return loResult;
        }

        /// <summary>
        /// füllt die ExpressionEvaluator-Klasse für die übergebene Node (deren Childs mit rein und irgendwann anders gemountet wird)
        /// darf nur in Abweichungen aufgerufen werden!
        /// </summary>
        /// <param name="poEvaluator">das Evaluator-Objekt mit dem die Funktion aufgerufen wurde und alle Klassen enthält</param>
        /// <param name="poEvalClass">die ExpressionEvaluator-Klasse, in die alle Parameter reingekopiert werden sollen</param>
        public override ExpressionEvaluator.Deklarations.Classes.SharedClass FillExpressionEvaluator(Evaluator poEvaluator, SharedClass poEvalClass)
        {
            ExpressionEvaluator.Deklarations.Classes.SharedClass loEvalClass = null;

            loEvalClass = base.FillExpressionEvaluator(poEvaluator, poEvalClass);

            // Children are filled into the class returned by the base call, not into poEvalClass,
            // so every child ends up in the same evaluator class.
            foreach (BaseNode chNode in this.Nodes)
            {
                chNode.FillExpressionEvaluator(poEvaluator, loEvalClass);
            }

            return loEvalClass;
        }

        /// <summary>
        /// interne Routine wird aufgerufen, wenn ein Kompilierversuch erfolgreich war
        /// </summary>
        public override void SetupAfterCompileSuccess()
        {
            base.SetupAfterCompileSuccess();

            foreach (BaseNode chNode in this.Nodes)
            {
                chNode.SetupAfterCompileSuccess();
            }
        }

        /// <summary>
        /// interne Routine, wird ausgerufen, wenn ein Node Werte in den Evaluator schreiben soll
        /// </summary>
        public override void SetExpressionEvaluatorValue()
        {
            base.SetExpressionEvaluatorValue();

            foreach (BaseNode chNode in this.Nodes)
            {
                chNode.SetExpressionEvaluatorValue();
            }
        }

        /// <summary>
        /// Rekursive Routine zur Ermittlung der Schachtelungstiefe einer vorgegebenen Node
        /// normale Nodes: zählen mit wenn sie dem Typ "poStartADNode" entsprechen; alle anderen werden ignoriert (End-bedingung trifft auf alle zu)
        /// Sonderfall: wenn poStartADNode eine IfNode ist, werden alle If und else-Nodes gezählt; alle anderen ignoriert (End-Bedingung ist IfNode oder ElseNode)
        /// </summary>
        /// <param name="poStartADNode">der Knoten, bei dem mit dem zurücklaufen begonnen wird</param>
        /// <param name="poCheckADNode">die Routine checkt tatsächlich nur den entsprechenden Typ</param>
        /// <param name="piCurrentLevel">der bislang gezählte Wert von Nodes, die gleich sind</param>
        /// <returns>Anzahl der geschachtelten Knoten</returns>
        private int GetNodeTypeTreeLevelRec(BaseNode poStartADNode, BaseNode poCheckADNode, int piCurrentLevel)
        {
            // For If and Else nodes both types count as one nesting kind. Every other node type
            // counts only ancestors of exactly the same runtime type, so subclasses and base
            // classes are not counted.
            if (poStartADNode is IfNode || poStartADNode is ElseNode)
            {
                if (poCheckADNode is IfNode || poCheckADNode is ElseNode)
                {
                    piCurrentLevel++;
                }
            }
            else if (poCheckADNode.GetType().Equals(poStartADNode.GetType()))
            {
                piCurrentLevel++;
            }
            // The walk stops once the parent is a BaseTreeRootNode, so the root itself is never
            // compared or counted. A node whose parent chain never reaches such a root would keep
            // recursing until ParentNode is null and then fail.
            if (poCheckADNode.ParentNode is BaseTreeRootNode)
            {
                return piCurrentLevel;
            }
            return GetNodeTypeTreeLevelRec(poStartADNode, poCheckADNode.ParentNode, piCurrentLevel);
        }

        /// <summary>
        /// Ermittlung der Schachtelungstiefe eines Knotens
        /// normale Nodes: zählen mit wenn sie dem Typ "poStartADNode" entsprechen; alle anderen werden ignoriert (End-bedingung trifft auf alle zu)
        /// Sonderfall: wenn poStartADNode eine IfNode ist, werden alle If und else-Nodes gezählt; alle anderen ignoriert (End-Bedingung ist IfNode oder ElseNode)
        /// </summary>
        /// <returns>Anzahl der geschachtelten Knoten</returns>
        public int GetNodeTypeTreeLevel()
        {
            // Starts at -1 because the node itself is the first one counted; a top-level node
            // therefore gets level 0, and one nested inside one parent of the same type gets level
            // 1. For an IfNode or ElseNode every If or Else ancestor counts, so an If inside an
            // Else inside an If gives 2.
            return GetNodeTypeTreeLevelRec(this, this, -1);  // this wird als Startknoten (zum Ermitteln des Typs und für Endbedingung) und zu prüfender Knoten übergeben)
        }

        /// <summary>
        /// arbeitet auf Fragen-Nodes, die in der übergebenen Node enthalten sind
        /// diese werden gemäß ihrem Status in den jeweiligen Branch in die JumpPoints-Struktur geschoben
        /// aus der Routine GetChildQuestionsJumpPoints aufgerufen
        /// </summary>
        /// <param name="poSourceNode">Node aus der der Baum aufgebaut wird</param>
        /// <param name="poParent">Parent-Referenz des Wurzelknotens zum Anhängen der OK/Open-Referenzen</param>
        /// <param name="poCurrentNode">Wurzelknoten von dem aus dieser Baumteil aufgebaut wird (kann eine BaseBranchNode oder eine ClassElementNode sein)</param>
        /// <param name="piUserLevel">eine Anzeige wird nur erzeugt, wenn die Node eine Print-Only- oder entsprechend höherwertige Anzeige-Einstellung hat</param>
        /// <param name="peValuesType">welche Art von Werten sollen angezeigt werden?</param>
        /// <param name="poActiveState">Werte in dieser Branch-Ebene sind sichtbar, deshalb sollen auch die Knoten angezeigt werden oder nicht</param>
        private void AddBranchValuesRec(BaseNode poSourceNode, GroupJumpPoint poParent, BaseNode poCurrentNode, int piUserLevel, BranchValuesTypes peValuesType, bool poActiveState)
        {
            if (poCurrentNode is BaseBranchNode)
            {
                // IfChainState wird ausgewertet, Item-Setting nicht (Item-Seting wird im Branch berücksichtigt) 
                bool lbIfChainActiveState = poCurrentNode.IsIfChainActiveForNode();
                BaseBranchNode lbBaseBranchNode = (BaseBranchNode)poCurrentNode;

                GroupJumpPoint lbParent = poParent;

                if (lbBaseBranchNode.Item is BaseClassFunctionItem lbItem) // es könnten sich in den Parametern noch Fragen befinden
                {
                    if (lbItem.ParameterTreeHandler != null) // aber nur, wenn es Parameter gibt
                    {
                        foreach (BaseNode chNode in lbItem.ParameterTreeHandler.RootNode.Nodes)
                        {
                            // Parameters of a branch's function item are checked with the branch's
                            // chain state before the branch's own If result is applied. Parameters
                            // of an If condition therefore still count when the condition is
                            // false.
                            AddBranchValuesRec(poSourceNode, poParent, chNode, piUserLevel, peValuesType, lbIfChainActiveState);
                        }
                    }
                }

                // A false If result switches off everything below this branch. An ElseNode is not
                // checked here, so its children rely on IsIfChainActiveForNode alone.
                if (lbIfChainActiveState)
                {
                    IfNode lbIfNode = lbBaseBranchNode as IfNode;
                    if (lbIfNode != null)
                    {
                        lbIfChainActiveState = lbIfNode.Item.GetIfResult(); // jetzt wird die Branch als Prüfziel herangezogen
                    }
                }

                // der übergordnete von unten aufsteigend
                foreach (BaseNode chNode in lbBaseBranchNode.Nodes)
                {
                    AddBranchValuesRec(poSourceNode, lbParent, chNode, piUserLevel, peValuesType, lbIfChainActiveState);
                }
            }
            else if (poCurrentNode is BaseClassFunctionNode lbBaseClassFunctionNode) // es könnten sich in den Parametern noch Fragen befinden
            {
                BaseClassFunctionItem lbItem = (BaseClassFunctionItem)poCurrentNode.Item;

                if (lbItem.ParameterTreeHandler != null) // aber nur, wenn es Parameter gibt
                {
                    foreach (BaseNode chNode in lbItem.ParameterTreeHandler.RootNode.Nodes)
                    {
                        // A function node passes on its caller's active state unchanged, so its
                        // parameter questions follow the enclosing branch.
                        AddBranchValuesRec(poSourceNode, poParent, chNode, piUserLevel, peValuesType, poActiveState);
                    }
                }
            }
            else if (poCurrentNode is BaseClassVariableNode lbClassVariableNode)
            {
                BaseClassVariableItem lbItem = lbClassVariableNode.Item;
                bool lbAddValue = false;

                // Only active nodes can fall into the four value lists. Inactive nodes can only
                // land in the Inactive list, so each variable belongs to one category per call.
                if (poActiveState)
                {
                    // Imported values are kept out of the reporter list, so a variable that is
                    // both assigned and import-assigned shows under Importiert and not under
                    // Erfasst.
                    if (!lbAddValue && !lbItem.IsImportAssigned && peValuesType == BranchValuesTypes.ReporterAssigned && lbItem.IsAssigned)
                    {
                        lbAddValue = true;
                    }

                    // The Optional list holds unanswered optional variables, even though the enum
                    // member name says OptionalAssigned. This matches IsBranchValuesCompleted,
                    // which counts such variables as optional.
                    if (poActiveState &&
                        !lbAddValue &&
                        peValuesType == BranchValuesTypes.OptionalAssigned && lbItem.IsOptional() && !lbItem.IsAssigned)
                    {
                        lbAddValue = true;
                    }

                    if (poActiveState &&
                        !lbAddValue &&
                        peValuesType == BranchValuesTypes.ImportAssigned &&
                        lbItem.IsImportAssigned)
                    {
                        lbAddValue = true;
                    }

                    if (poActiveState &&
                        !lbAddValue &&
                        peValuesType == BranchValuesTypes.NotAssigned &&
                        !lbItem.IsAssigned && !lbItem.IsOptional())
                    {
                        lbAddValue = true;
                    }
                }

                // Inactive takes every variable below a switched-off branch, whether or not it is
                // assigned.
                if (!lbAddValue && peValuesType == BranchValuesTypes.Inactive && !poActiveState)
                {
                    lbAddValue = true;
                }

                if (lbAddValue)
                {
                    string lsValue = "";
                    lsValue = lbItem.ValueDisplayString(poCurrentNode);

                    // The jump target is the declaration node in the class tree, not the node
                    // being walked. The list order uses that node's FlatTreeOrder, so entries sort
                    // by declaration position.
                    TreeJumpPoint lbChildJumpPoint = new TreeJumpPoint(poParent, lbItem.Name, lsValue, lbItem.DeclarationNode, TreeJumpPoint.TargetTreeTypes.ClassTree, lbItem.DeclarationNode.FlatTreeOrder);
                    lbChildJumpPoint.OrderIndex = lbItem.DeclarationNode.FlatTreeOrder;
                    // A variable reached through more than one path, for example as a function
                    // parameter and directly, is added only once per group, keyed by ADNodeKey.
                    if (!poParent.ChildNodeKeyExists(lbChildJumpPoint.ADNodeKey))
                    {
                        poParent.Childs.Add(lbChildJumpPoint);
                    }
                }
            }
        }

        public BaseJumpPoint GetChildQuestionsJumpPoints(BaseNode poSourceNode, int piUserLevel)
        {
            // This needs poSourceNode.Item to be set, otherwise it throws before any check is
            // made.
            string lsDisplayString = poSourceNode.Item.Text;

            if (poSourceNode.Item is BaseClassElementItem)
            {
                // ValueDisplayString is used so that masked values, such as passwords, are not
                // shown as plain text.
                lsDisplayString = ((BaseClassElementItem)poSourceNode.Item).ValueDisplayString(poSourceNode); // Prüfung auf Passwörter etc.
            }

            TreeJumpPoint lbJumpPoint = null;

            // lbJumpPoint stays null for any other root type. A branch source node would then fail
            // when groups are attached to it further down.
            if (poSourceNode.RootNode is ClassTreeRootNode)
            {
                lbJumpPoint = new TreeJumpPoint(null, poSourceNode.Item.Name, lsDisplayString, poSourceNode, TreeJumpPoint.TargetTreeTypes.ClassTree, poSourceNode.FlatTreeOrder);
            }
            else if (poSourceNode.RootNode is DocumentTreeRootNode)
            {
                lbJumpPoint = new TreeJumpPoint(null, poSourceNode.Item.Name, lsDisplayString, poSourceNode, TreeJumpPoint.TargetTreeTypes.DocumentTree, poSourceNode.FlatTreeOrder);
            }
            else if (poSourceNode.RootNode is DialogTreeRootNode)
            {
                lbJumpPoint = new TreeJumpPoint(null, poSourceNode.Item.Name, lsDisplayString, poSourceNode, TreeJumpPoint.TargetTreeTypes.DialogTree, poSourceNode.FlatTreeOrder);
            }
            else if (poSourceNode.RootNode is ParameterTreeRootNode)
            {
                // Parameter variables point into the class tree because their declarations live
                // there.
                lbJumpPoint = new TreeJumpPoint(null, poSourceNode.Item.Name, lsDisplayString, poSourceNode, TreeJumpPoint.TargetTreeTypes.ClassTree, poSourceNode.FlatTreeOrder); // alle Parameter-Variablen zeigen in den ClassTree
            }

            if (poSourceNode is BaseBranchNode)
            {
                GroupJumpPoint lbOpenQuestions = new GroupJumpPoint(lbJumpPoint, "Enthaltene Fragen", "", GroupJumpPoint.GroupTypes.BranchValuesGroup);
                GroupJumpPoint loUnassignedCategory = new GroupJumpPoint(lbJumpPoint, "Offen", "",
                    GroupJumpPoint.GroupTypes.BranchValuesUnassigned);
                // Each category walks the whole subtree again, once per BranchValuesTypes value,
                // so the cost is five full walks. Each walk starts from the source node's own
                // IfChain state.
                AddBranchValuesRec(poSourceNode, loUnassignedCategory, poSourceNode, piUserLevel, BranchValuesTypes.NotAssigned, poSourceNode.IsIfChainActiveForNode());

                // Sorting happens after collection because the walk order follows the tree, not
                // FlatTreeOrder. Empty groups are left out so navigation shows only lists that
                // have entries.
                loUnassignedCategory.Childs = loUnassignedCategory.Childs.OrderBy(x => x.OrderIndex).ToList();
                if (loUnassignedCategory.Childs.Count > 0)
                {
                    lbOpenQuestions.Childs.Add(loUnassignedCategory);
                }

                GroupJumpPoint lbCompletedQuestions = new GroupJumpPoint(lbJumpPoint, "Erledigt", "", GroupJumpPoint.GroupTypes.BranchValuesCompleted);
                GroupJumpPoint loAssignedCategory = new GroupJumpPoint(lbJumpPoint, "Erfasst", "",
                    GroupJumpPoint.GroupTypes.BranchValuesReporterAssigned);
                AddBranchValuesRec(poSourceNode, loAssignedCategory, poSourceNode, piUserLevel,
                    BranchValuesTypes.ReporterAssigned, poSourceNode.IsIfChainActiveForNode());

                loAssignedCategory.Childs = loAssignedCategory.Childs.OrderBy(x => x.OrderIndex).ToList();
                if (loAssignedCategory.Childs.Count > 0)
                {
                    lbCompletedQuestions.Childs.Add(loAssignedCategory);
                }

                GroupJumpPoint loOptionalCategory = new GroupJumpPoint(lbJumpPoint, "Optional", "",
                    GroupJumpPoint.GroupTypes.BranchValuesOptionalAssigned);
                AddBranchValuesRec(poSourceNode, loOptionalCategory, poSourceNode, piUserLevel,
                    BranchValuesTypes.OptionalAssigned, poSourceNode.IsIfChainActiveForNode()); // erzeugt alle Optionen in der Unterbauteil

                loOptionalCategory.Childs = loOptionalCategory.Childs.OrderBy(x => x.OrderIndex).ToList();
                if (loOptionalCategory.Childs.Count > 0)
                {
                    lbCompletedQuestions.Childs.Add(loOptionalCategory);
                }

                GroupJumpPoint loImportCategory = new GroupJumpPoint(lbJumpPoint, "Importiert", "",
                    GroupJumpPoint.GroupTypes.BranchValuesImportAssigned);
                AddBranchValuesRec(poSourceNode, loImportCategory, poSourceNode, piUserLevel,
                    BranchValuesTypes.ImportAssigned, poSourceNode.IsIfChainActiveForNode());

                loImportCategory.Childs = loImportCategory.Childs.OrderBy(x => x.OrderIndex).ToList();
                if (loImportCategory.Childs.Count > 0)
                {
                    lbCompletedQuestions.Childs.Add(loImportCategory);
                }

                // Erfasst, Optional and Importiert are grouped under Erledigt. Offen and the
                // inactive group sit beside it directly under Enthaltene Fragen.
                if (lbCompletedQuestions.Childs.Count > 0)
                {
                    lbOpenQuestions.Childs.Add(lbCompletedQuestions);
                }

                GroupJumpPoint loInactiveCategory = new GroupJumpPoint(lbJumpPoint, "In abgeschalteten Bereichen", "",
                    GroupJumpPoint.GroupTypes.BranchValuesInactive);
                AddBranchValuesRec(poSourceNode, loInactiveCategory, poSourceNode, piUserLevel,
                    BranchValuesTypes.Inactive, poSourceNode.IsIfChainActiveForNode());

                loInactiveCategory.Childs =
                    loInactiveCategory.Childs.OrderBy(x => x.OrderIndex).ToList();
                if (loInactiveCategory.Childs.Count > 0)
                {
                    lbOpenQuestions.Childs.Add(loInactiveCategory);
                }

                if (lbOpenQuestions.Childs.Count > 0)
                {
                    lbJumpPoint.Childs.Add(lbOpenQuestions);
                }
            }

            return lbJumpPoint;
        }

        #endregion Methods NodeHandling
    }
}
