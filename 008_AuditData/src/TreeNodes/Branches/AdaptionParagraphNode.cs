/*
 * Builds the document content of an adaption paragraph node from its item's ordered list of
 * adaptions, which are text, picture, chart, table and page-break entries. BuildDOM turns each
 * adaption into its own block in the parent container, and GetAdaptionDisplayText renders the same
 * list as one plain string. Inline value references of the form "<WERT:key|format>" are resolved
 * through the tree's datastore handler. ResolveInlineReferences replaces them within a single
 * string, while GetItemSplit splits text into plain and reference parts so BuildDOM can colour
 * each reference by whether it resolved. The node accepts no child nodes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Serialization;
using NLog;
using System.IO;
using AuditData.DatastoreItems.Adaptions;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;

namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// Represents a node of type AdaptionParagraph
    /// </summary>
    [Serializable]
    public sealed class AdaptionParagraphNode : BaseBranchNode
    {
        // Logger für den aktuellen Datentyp
        [NonSerialized()]
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Konstruktor
        /// </summary>
        public AdaptionParagraphNode()
            : base()
        { }


        /// <summary>
        /// Joins one line per recognised adaption, each followed by a blank line. Text is shown
        /// with its references resolved, pictures, charts and tables as bracketed placeholders, and
        /// page breaks as "{Seitenumbruch}". Adaptions of any other type are skipped. Returns ""
        /// when the item has no adaption list.
        /// </summary>
        public string GetAdaptionDisplayText()
        {
            string lsReturn = null;
            lsReturn = "";
            if (Item.Adaptions != null)
            {
                foreach (DatastoreItems.Adaptions.BaseAdaption loAdaption in Item.Adaptions)
                {
                    if (loAdaption is AuditData.DatastoreItems.Adaptions.PargraphAdaption)
                    {
                        AuditData.DatastoreItems.Adaptions.PargraphAdaption loAdaptionTextPart = (AuditData.DatastoreItems.Adaptions.PargraphAdaption)loAdaption;
                        // Resolving on the text alone, before the "\n\n" separator is appended,
                        // keeps the separators out of the reference scan.
                        lsReturn = lsReturn + this.ResolveInlineReferences(loAdaptionTextPart.Text) + "\n\n";
                    }
                    else if (loAdaption is AuditData.DatastoreItems.Adaptions.PictureAdaption)
                    {
                        AuditData.DatastoreItems.Adaptions.PictureAdaption loAdaptionPicturePart = (AuditData.DatastoreItems.Adaptions.PictureAdaption)loAdaption;
                        // The placeholder also passes through ResolveInlineReferences, so a
                        // picture name that contains a "<WERT:...>" pattern would have it
                        // replaced.
                        lsReturn = lsReturn + this.ResolveInlineReferences("{Bild-Referenz: " + loAdaptionPicturePart.PictureName + "}") + "\n\n";
                    }
                    else if (loAdaption is AuditData.DatastoreItems.Adaptions.ChartAdaption)
                    {
                        AuditData.DatastoreItems.Adaptions.ChartAdaption loAdaptionChartPart = (AuditData.DatastoreItems.Adaptions.ChartAdaption)loAdaption;
                        // The chart is shown only by its reference key, and the chart node itself
                        // is not looked up here.
                        lsReturn = lsReturn + this.ResolveInlineReferences("{Diagramm-Referenz: " + loAdaptionChartPart.ChartReference.ToString() + "}") + "\n\n";
                    }
                    else if (loAdaption is AuditData.DatastoreItems.Adaptions.TableAdaption)
                    {
                        AuditData.DatastoreItems.Adaptions.TableAdaption loAdaptionTablePart = (AuditData.DatastoreItems.Adaptions.TableAdaption)loAdaption;
                        // Table content does not appear in the display text; only a fixed
                        // placeholder is written.
                        lsReturn = lsReturn + this.ResolveInlineReferences("{Benutzerdefinierte Tabelle}") + "\n\n";
                    }
                    else if (loAdaption is AuditData.DatastoreItems.Adaptions.PagebreakAdaption)
                    {
                        // Page breaks skip reference resolution because the placeholder is a
                        // constant.
                        lsReturn = lsReturn + "{Seitenumbruch}\n\n";
                    }
                }
            }
            // Trim removes the separator left after the last adaption, so "A\n\nB\n\n" becomes
            // "A\n\nB".
            lsReturn = lsReturn.Trim();
            return lsReturn;
        }

        /// <summary>
        /// Common base so GetItemSplit can return plain text and reference parts in one ordered
        /// list.
        /// </summary>
        private class BaseSplitType
        {

        }

        /// <summary>
        /// A run of literal text between references, or before the first or after the last one; it
        /// may be empty.
        /// </summary>
        private class TextSplitPart : BaseSplitType
        {
            private string _Text;
            public string Text
            {
                get { return _Text; }
                set { _Text = value; }
            }
        }

        /// <summary>
        /// One "&lt;WERT:...&gt;" occurrence, with its raw text, parsed format, formatted display
        /// text and the datastore item it resolved to.
        /// </summary>
        private class ReferenceSplitPart : BaseSplitType
        {
            private string _ReferenceString;
            /// <summary>
            /// Guid.Empty when the reference did not resolve to a class element item; BuildDOM
            /// relies on this to pick the invalid-reference colour.
            /// </summary>
            private Guid _Key;
            private string _DisplayFormat;
            private string _DisplayText;
            /// <summary>
            /// Null when the key did not parse or no item was found; otherwise the found item, even
            /// if that item is not a class element.
            /// </summary>
            private DatastoreItems.BaseItem _TargetItem;

            public string ReferenceString
            {
                get { return _ReferenceString; }
                set { _ReferenceString = value; }
            }

            public Guid Key
            {
                get { return _Key; }
                set { _Key = value; }
            }

            public string DisplayFormat
            {
                get { return _DisplayFormat; }
                set { _DisplayFormat = value; }
            }

            public string DisplayText
            {
                get { return _DisplayText; }
                set { _DisplayText = value; }
            }

            public DatastoreItems.BaseItem TargetItem
            {
                get { return _TargetItem; }
                set { _TargetItem = value; }
            }

        }

        /// <summary>
        /// Splits text into alternating TextSplitPart and ReferenceSplitPart entries in source
        /// order. For example "Summe: &lt;WERT:k|N2&gt; EUR" gives the text "Summe: ", a reference
        /// with key k and format "N2", then the text " EUR".
        /// </summary>
        private List<BaseSplitType> GetItemSplit(string psText)
        {
            List<BaseSplitType> loItemSplit = null;

            loItemSplit = new List<BaseSplitType>();

            // The lazy ".+?" ends each match at the first ">" after "<WERT:", so two references on
            // one line stay separate matches.
            Regex loRegEx = new Regex("<WERT:.+?>");
            Match loMatch = loRegEx.Match(psText);

            string lsSource = psText;

            // Each pass consumes the text up to and including the match, then searches again in
            // the remainder, so Index always refers to the shortened lsSource.
            while (loMatch != null && string.IsNullOrEmpty(loMatch.Value) == false)
            {
                // Textanteil bis zur Match-Position
                string lsPrefix = lsSource.Substring(0, loMatch.Index);
                // Added even when the match starts at position 0, so the list can hold empty text
                // parts.
                loItemSplit.Add(new TextSplitPart() { Text = lsPrefix });

                // Reference-Anteil
                string lsReferenceString = lsSource.Substring(loMatch.Index, loMatch.Length);
                // Key und Format ermitteln

                string[] larrComponents = loMatch.Value.Split('|');
                // Skips the six characters of "<WERT:", leaving the key text before the "|".
                string lsKey = larrComponents[0].Substring(6);
                // Drops the closing ">" so only the format text between "|" and ">" remains.
                string lsFormat = larrComponents[1].Substring(0, larrComponents[1].Length - 1);

                DatastoreItems.BaseItem loReferenceDataItem = null;
                try
                {
                    Guid loKey;
                    // A key that does not parse as a Guid leaves the item null and falls through
                    // to the not-found text.
                    if (Guid.TryParse(lsKey, out loKey) == true)
                    {
                        // The lookup goes through the tree root, so the node must already be
                        // attached to a tree when this runs.
                        loReferenceDataItem = this.RootNode.Tree.GetDatastoreHandler().GetItemByKey(loKey);
                    }
                }
                catch
                {

                }

                string lsDisplayText = "{Referenz nicht gefunden}";
                // Only class element items can format a value; any other item type is treated like
                // a missing one.
                if (loReferenceDataItem != null && loReferenceDataItem is DatastoreItems.ClassElements.BaseClassElementItem)
                {
                    lsDisplayText = ((DatastoreItems.ClassElements.BaseClassElementItem)loReferenceDataItem).ValueFormatedString(lsFormat);
                    loItemSplit.Add(new ReferenceSplitPart() { ReferenceString = lsReferenceString, Key = loReferenceDataItem.Key, DisplayFormat = lsFormat, DisplayText = lsDisplayText, TargetItem = loReferenceDataItem });
                } 

                else
                {
                    // Empty key marks the part as unresolved; the raw reference text is still kept
                    // for output as a text reference.
                    loItemSplit.Add(new ReferenceSplitPart() { ReferenceString = lsReferenceString, Key = new Guid(), DisplayFormat = lsFormat, DisplayText = lsDisplayText, TargetItem = loReferenceDataItem });
                }

                // Continues after the match, so text already consumed is never scanned again.
                lsSource = lsSource.Substring(loMatch.Index + loMatch.Length);
                loMatch = loRegEx.Match(lsSource);
            }

            // Rest abschließen
            if (lsSource != null && lsSource.Length > 0)
            {
                // Trailing text after the last reference; omitted when empty, so text ending on a
                // reference has no empty final part.
                loItemSplit.Add(new TextSplitPart() { Text = lsSource });
            }

            return loItemSplit;
        }

        /// <summary>
        /// Returns the text with every "&lt;WERT:key|format&gt;" replaced by the referenced
        /// element's value formatted with that format, or by "{Ungültige Referenz}" when the key
        /// does not parse or does not lead to a class element item.
        /// </summary>
        private string ResolveInlineReferences(string psText)
        {
            string lsReturn = null;

            lsReturn = psText;

            Regex loRegEx = new Regex("<WERT:.+?>");
            Match loMatch = loRegEx.Match(lsReturn);


            while (loMatch != null && string.IsNullOrEmpty(loMatch.Value) == false)
            {
                // Referenz-Anteil                
                string[] larrComponents = loMatch.Value.Split('|');
                // Same parsing as in GetItemSplit: six characters of "<WERT:" are dropped for the
                // key and the closing ">" for the format.
                string lsKey = larrComponents[0].Substring(6);
                string lsFormat = larrComponents[1].Substring(0, larrComponents[1].Length - 1);

                DatastoreItems.BaseItem loReferenceDataItem = null;
                try
                {
                    Guid loKey;
                    if (Guid.TryParse(lsKey, out loKey) == true)
                    { loReferenceDataItem = this.RootNode.Tree.GetDatastoreHandler().GetItemByKey(loKey); }
                }
                catch (Exception ex)
                { string message = ex.Message; }

                string lsValue = "{Ungültige Referenz}";
                if (loReferenceDataItem != null && loReferenceDataItem is DatastoreItems.ClassElements.BaseClassElementItem)
                {
                    // Referenz verfügbar
                    lsValue = ((DatastoreItems.ClassElements.BaseClassElementItem)loReferenceDataItem).ValueFormatedString(lsFormat);
                }

                // Replace swaps every occurrence of the same reference text at once, so repeated
                // references are looked up only once.
                lsReturn = lsReturn.Replace(loMatch.Value, lsValue);
                // The search restarts from the beginning of the updated string, because the
                // earlier replacements shifted the positions.
                loMatch = loRegEx.Match(lsReturn);

            }

            return lsReturn;
        }


        /// <summary>
        /// Baut die Anpassungen der Überarbeitung der Reihe nach als eigene Blöcke in den übergeordneten Container:
        /// Texte als Absätze (Wert-Verweise aufgelöst), Bilder, Diagramme (mit ihren benutzerdefinierten Einstellungen),
        /// Tabellen und Seitenumbrüche. Gelöschte oder ausgeblendete Überarbeitungen erscheinen nicht.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            // The callback fires before the visibility check, so it also sees deleted and hidden
            // nodes.
            if (poDOM.StartNodeCallback != null)
            {
                poDOM.StartNodeCallback(this);
            }

            // Deleted or hidden items, and items without an adaption list, add nothing to the
            // document.
            if (Item.DeletedState || IsHiddenInDocument() || Item.Adaptions == null)
            {
                return;
            }

            // Adaptions are emitted in list order, each as separate blocks in the same parent
            // container.
            foreach (BaseAdaption loAdaption in Item.Adaptions)
            {
                if (loAdaption is PargraphAdaption loTextAdaption)
                {
                    // Marginal text is built before the paragraph, so it comes ahead of the
                    // paragraph it belongs to in the container.
                    BuildMarginalieDOM(loTextAdaption.MarginalieTitle, loTextAdaption.MarginalieText, pbBuildClassElementsAsTextReferences, poParentStructureContainer);
                    // The paragraph is added to the container first and filled afterwards; a null
                    // text still leaves an empty paragraph behind.
                    ParagraphBlock loParagraph = AddAdaptionParagraph(loTextAdaption, DocumentBuilder.StyleMapping.DefaultStyleParagraphNode, poParentStructureContainer);

                    foreach (BaseSplitType loPart in GetItemSplit(loTextAdaption.Text ?? ""))
                    {
                        if (loPart is TextSplitPart loTextPart)
                        {
                            // Plain text parts are passed with true for the third argument,
                            // independent of pbBuildClassElementsAsTextReferences.
                            AddTextWithValueReferences(loParagraph, loTextPart.Text, true, GetIndividualizationColor());
                        }
                        else if (pbBuildClassElementsAsTextReferences)
                        {
                            // In text-reference mode the raw "<WERT:...>" string is written
                            // unchanged in the individualization colour instead of its value.
                            loParagraph.AddElement(new lanneTec.Elements.TextPart(((ReferenceSplitPart)loPart).ReferenceString, GetIndividualizationColor()));
                        }
                        else
                        {
                            // An unresolved reference keeps its placeholder text in the colour of invalid references
                            ReferenceSplitPart loReferencePart = (ReferenceSplitPart)loPart;
                            // Resolved values take the variable colour only when colourizing is
                            // switched on, otherwise black.
                            System.Drawing.Color loColor = DocumentBuilder.ColorizeVariablesAndFunctions ? ValbeTo.GlobalSettings.DocumentBuilder.ColorVariables : System.Drawing.Color.Black;
                            // Guid.Empty comes from GetItemSplit when the lookup failed, so the
                            // "{Referenz nicht gefunden}" text is shown in the invalid-reference
                            // colour.
                            if (loReferencePart.Key == Guid.Empty)
                            {
                                loColor = ValbeTo.GlobalSettings.DocumentBuilder.ColorInvalidReference;
                            }
                            loParagraph.AddElement(new lanneTec.Elements.TextPart(loReferencePart.DisplayText, loColor));
                        }
                    }
                }
                else if (loAdaption is PictureAdaption loPictureAdaption)
                {
                    // Picture adaptions without bytes are skipped, so no paragraph is created for
                    // them.
                    if (loPictureAdaption.PictureBytes != null)
                    {
                        // The picture is written to a file of its own in the temp folder, since the image element reads it from there
                        string lsExtension = Path.GetExtension(loPictureAdaption.PictureName ?? "");
                        // The name combines node key, counter and extension: key k, counter 3 and
                        // name "a.jpg" give "DOM_PIC{k}(3).jpg", and a missing extension falls
                        // back to ".png".
                        string lsPictureFile = Path.Combine(poDOM.TempDirectory, "DOM_PIC" + Key.ToString() + "(" + poDOM.PictureCustomCreateCounter.ToString() + ")" + (string.IsNullOrEmpty(lsExtension) ? ".png" : lsExtension));
                        // Increasing the shared counter after each use keeps file names unique for
                        // several pictures of this node within one DOM.
                        poDOM.PictureCustomCreateCounter++;
                        File.WriteAllBytes(lsPictureFile, loPictureAdaption.PictureBytes);

                        // The image paragraph uses the adaption's style or the default image
                        // style, and keeps the picture's width percentage.
                        AddAdaptionParagraph(loPictureAdaption, DocumentBuilder.StyleMapping.DefaultStyleImageNode, poParentStructureContainer)
                            .AddElement(new lanneTec.Elements.Image(lsPictureFile, loPictureAdaption.PictureName ?? "", loPictureAdaption.WidthPercentage));
                    }
                }
                else if (loAdaption is ChartAdaption loChartAdaption)
                {
                    // The reference names the chart node, or else the chart item of its declaration
                    ChartNode loChartNode = RootNode.FindNodeByKey(loChartAdaption.ChartReference) as ChartNode;
                    // Falls back to the datastore only when the tree has no chart node with that
                    // key.
                    if (loChartNode == null)
                    {
                        // The null-conditional keeps a missing item from failing; the chart is
                        // then skipped.
                        loChartNode = RootNode.Tree.GetDatastoreHandler().GetItemByKey(loChartAdaption.ChartReference)?.DeclarationNode as ChartNode;
                    }

                    // Without a resolvable chart node nothing is emitted for this adaption, not
                    // even an empty paragraph.
                    if (loChartNode != null)
                    {
                        ParagraphBlock loParagraph = AddAdaptionParagraph(loChartAdaption, DocumentBuilder.StyleMapping.DefaultStyleChartNode, poParentStructureContainer);
                        // The chart node renders into the paragraph just created, using the
                        // adaption's own chart settings instead of its defaults.
                        loChartNode.BuildDOMCustom(loChartAdaption.CustomChart, pbIgnoreSwitches, poDOM, poParentStructureContainer, loParagraph, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                    }
                }
                else if (loAdaption is TableAdaption loTableAdaption)
                {
                    // A table adaption without table data adds no block.
                    if (loTableAdaption.CustomTable != null)
                    {
                        poParentStructureContainer.AddBlock(BuildCustomTableDOM(loTableAdaption, pbBuildClassElementsAsTextReferences));
                    }
                }
                else if (loAdaption is PagebreakAdaption loPagebreakAdaption)
                {
                    // The break sits in a paragraph of its own, styled like a text paragraph
                    // unless the adaption names a style.
                    AddAdaptionParagraph(loPagebreakAdaption, DocumentBuilder.StyleMapping.DefaultStyleParagraphNode, poParentStructureContainer).AddElement(new lanneTec.Elements.PageBreak());
                }
            }
        }

        /// <summary>
        /// Neuer Absatz im Container mit der Formatvorlage der Anpassung, ohne eine solche mit der übergebenen
        /// </summary>
        private ParagraphBlock AddAdaptionParagraph(BaseDocumentAdaption poAdaption, string psDefaultStyle, StructureContainer poParentStructureContainer)
        {
            // A style that is null, empty or only whitespace counts as missing, so the default
            // style for the block kind is used.
            ParagraphBlock loParagraph = new ParagraphBlock(GetStyleAttributes(string.IsNullOrWhiteSpace(poAdaption.Style) ? psDefaultStyle : poAdaption.Style));
            // The block is placed in the container before it is returned, so elements added by the
            // caller appear in the document.
            poParentStructureContainer.AddBlock(loParagraph);
            return loParagraph;
        }

        /// <summary>
        /// Baut die benutzerdefinierte Tabelle: Spaltenbreiten in Prozent der Tabelle, Zeilen mit Kopfzeilen-Kennung,
        /// Zellen mit Verbindung nach links/oben, Ausrichtung, Formatvorlage und Text (Wert-Verweise aufgelöst)
        /// </summary>
        private TableBlock BuildCustomTableDOM(TableAdaption poTableAdaption, bool pbBuildClassElementsAsTextReferences)
        {
            CustomTable loCustomTable = poTableAdaption.CustomTable;
            // Style precedence: the table's own style name, then the adaption's style, then the
            // default table style.
            string lsStyle = !string.IsNullOrWhiteSpace(loCustomTable.Stylename) ? loCustomTable.Stylename
                : (!string.IsNullOrWhiteSpace(poTableAdaption.Style) ? poTableAdaption.Style : DocumentBuilder.StyleMapping.DefaultStyleTableNode);
            TableBlock loTableBlock = new TableBlock(GetStyleAttributes(lsStyle));

            // The total width is rounded to a whole percent, with 87.6 becoming 88; Math.Round
            // sends exact halves to the even number, so 98.5 becomes 98.
            loTableBlock.TableTotalWidthPercent = (int)Math.Round(loCustomTable.TotalWidthPercentage);
            foreach (CustomColumn loColumn in loCustomTable.Columns)
            {
                // Column widths are taken in column order; cells are not checked against this
                // count.
                loTableBlock.ColumnSizePercentDefinitions.Add(loColumn.WidthPercentage);
            }

            foreach (CustomRow loRow in loCustomTable.Rows)
            {
                TableRowBlock loRowBlock = new TableRowBlock();
                // Carries the header-row flag so the renderer can treat the row as a table header.
                loRowBlock.TableHeader = loRow.TableHeader;
                // The row joins the table before its cells are added.
                loTableBlock.AddRow(loRowBlock);

                foreach (CustomCell loCell in loRow.Cells)
                {
                    TableCellBlock loCellBlock = new TableCellBlock();
                    loCellBlock.MergeLeft = loCell.MergeLeft;
                    // Merge flags are copied as they are; cells whose flags are set still get a
                    // cell block and a paragraph.
                    loCellBlock.MergeUp = loCell.MergeUp;
                    loCellBlock.Justification = loCell.Justification;
                    loRowBlock.AddCell(loCellBlock);

                    // Every cell gets one paragraph with its own style, or the default table cell
                    // style when none is set.
                    ParagraphBlock loParagraph = new ParagraphBlock(GetStyleAttributes(string.IsNullOrWhiteSpace(loCell.StyleName) ? DocumentBuilder.StyleMapping.DefaultStyleTableCellNode : loCell.StyleName));
                    // Justification is set on both the cell and its paragraph.
                    loParagraph.Justification = loCell.Justification;
                    // Unlike text adaptions, cell text receives the caller's text-reference flag.
                    AddTextWithValueReferences(loParagraph, loCell.Value, pbBuildClassElementsAsTextReferences, GetIndividualizationColor());
                    loCellBlock.AddParagraph(loParagraph);
                }
            }

            return loTableBlock;
        }

        // Methoden
        // --------
        // Implementierung für MustOverride von Basiklasse
        public override System.Type GetItemType()
        { return typeof(DatastoreItems.Branches.AdaptionParagraphItem); }

        // Implementierung für MustOverride von Basisklasse
        internal override void SetItemReferenceHandler(Guid poItemKey, AuditData.Handler.Datastore poDS, bool bAddNodeReference = true)
        { SetItemReferenceHandler<DatastoreItems.Branches.AdaptionParagraphItem>(poItemKey, poDS, bAddNodeReference); }

        /// <summary>
        /// An adaption paragraph takes no children of any type.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        { return false; }

        /// <summary>
        /// Gibt eine typsichere Referenz auf die Item-Haupteigenschaft des Baumnode.
        /// </summary>
        public DatastoreItems.Branches.AdaptionParagraphItem Item
        { get { return (DatastoreItems.Branches.AdaptionParagraphItem)base.Item; } }

        /// <summary>
        /// Returns the shared static logger of this class to the base class.
        /// </summary>
        protected override Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
