/*
 * Exercises the audit data model on a Sample built freshly in each test. The tests cover XML round
 * trips of the store and its document and class trees, tree walks, numbering and removals, and
 * conditions compiled through the evaluator. They also cover merges of value and permission series
 * from one Sample into another, and output as DOCX and HTML. Each test instance gets its own temp
 * folder. The paragraph, cell and list text calls and the document builders use that folder for
 * their paths, and Dispose removes it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AuditData.DatastoreItems.Adaptions;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.Handler;
using AuditData.Merge;
using AuditData.Merge.Series;
using AuditData.Permissions;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;
using DocumentFormat.OpenXml.Packaging;
using lanneTec.Document.Generators;
using ValbeTo;
using Xunit;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace AuditData.Tests
{
    // The compiled evaluator and the document generators keep static state, so these tests run one after another.
    [CollectionDefinition("AuditData", DisableParallelization = true)]
    public class AuditDataCollection { }

    [Collection("AuditData")]
    public class AuditDataTests : IDisposable
    {
        /// <summary>
        /// The folder name is new for each instance, and xUnit constructs the class for every test,
        /// so no test sees another test's files.
        /// </summary>
        private readonly string _Dir = Path.Combine(Path.GetTempPath(), "auditdata-" + Guid.NewGuid().ToString("N"));

        public AuditDataTests()
        {
            Directory.CreateDirectory(_Dir);
        }

        /// <summary>
        /// Deletes recursively, taking with it every file the builders wrote.
        /// </summary>
        public void Dispose() => Directory.Delete(_Dir, true);

        /// <summary>
        /// Gets paragraph text with the folder arguments pointed at the test folder. With
        /// pbAsReferences true, value references stay as reference strings, as the Replace case
        /// checks.
        /// </summary>
        private string ParagraphText(ParagraphNode poNode, bool pbAsReferences = false) => poNode.GetFullParagraphText(_Dir, "", "", false, pbAsReferences);

        [Fact]
        public void Datastore_and_trees_load_from_their_XML()
        {
            Sample loSample = new Sample();
            // A landscape section is added so the check can show that the round trip keeps a
            // section's page orientation.
            loSample.Add<SectionNode>(loSample.Chapter, typeof(SectionItem), "Quer").Item.PageOrientation = DOCXGenerator.SectionTypes.NextLandscape;
            string lsStore = XMLFunctions.ObjectToString(loSample.DS);
            string lsDocument = XMLFunctions.ObjectToString(loSample.Document);
            string lsClasses = XMLFunctions.ObjectToString(loSample.Classes);

            // The store is restored first and passed to both tree restores, so the assertions
            // below can require their nodes to share its item instances.
            Datastore loStore = new Datastore().RestoreFromXML(ref lsStore);
            DocumentTree loDocument = BaseTree.RestoreTreeFromXML<DocumentTree>(ref lsDocument, loStore);
            ClassTree loClasses = BaseTree.RestoreTreeFromXML<ClassTree>(ref lsClasses, loStore);

            ChapterNode loChapter = Assert.IsType<ChapterNode>(Assert.Single(loDocument.RootNode.Nodes));
            Assert.Equal("Ergebnis", loChapter.Item.Text);
            Assert.Equal(DOCXGenerator.SectionTypes.NextLandscape, Assert.IsType<SectionNode>(loChapter.Nodes.Last()).Item.PageOrientation);
            // The value shown in the paragraph and the declaration in the class tree share one item of the store.
            NumericVariableNode loShown = Assert.IsType<NumericVariableNode>(((ParagraphNode)loChapter.Nodes[0]).Nodes[1]);
            // Same, not Equal: the store, the paragraph and the class tree must hold one item
            // instance.
            Assert.Same(loStore.GetItemByKey(loSample.Revenue.Item.Key), loShown.Item);
            Assert.Same(loShown.Item, loClasses.RootNode.FindNodeByKey(loSample.Revenue.Key).Item);
            Assert.Equal(250m, Convert.ToDecimal(loShown.Item.Assignment.Value));
            // The numeric value 250 is written into the paragraph text.
            Assert.Equal("Der Umsatz beträgt 250 Euro.", ParagraphText((ParagraphNode)loChapter.Nodes[0]));
        }

        [Fact]
        public void Tree_is_walked_numbered_and_changed_by_its_rules()
        {
            Sample loSample = new Sample();
            ChapterNode loSecond = loSample.Add<ChapterNode>(loSample.Document.RootNode, typeof(ChapterItem), "Zweites");
            ChapterNode loSub = loSample.Add<ChapterNode>(loSample.Chapter, typeof(ChapterItem), "Unterkapitel");

            // The recursive walk over the table yields its cells in order, A1 then B1.
            Assert.Equal(new[] { "A1", "B1" }, loSample.Table.GetAllChildNodesByTypeRecursivly<TableCellNode>().Select(n => n.Item.Name));
            // Ordinals follow position. The sample's chapter is 1, its new sub-chapter is 1.1, and
            // the chapter added after it at the root is 2.
            Assert.Equal(new[] { "1", "1.1", "2" }, new[] { loSample.Chapter, loSub, loSecond }.Select(n => n.GetOrdinalNumber("")));

            // A table takes rows but no text; the refusal leaves the table as it was.
            TextNode loText = (TextNode)loSample.DS.CreateNewItem(typeof(TextItem)).CreateNewDeclarationNode();
            Assert.Equal("NodeTyp ist nicht erlaubt!", Assert.Throws<Exception>(() => loSample.Table.AddNode(loText)).Message);
            Assert.Equal(3, loSample.Table.Nodes.Count);

            // A variable still shown in the document keeps its declaration; the paragraph goes with its items.
            List<BaseNode> loRemoved = new List<BaseNode>(), loKept = new List<BaseNode>();
            // RemoveNode returns false when it keeps the node and reports the node in the kept
            // list instead.
            Assert.False(loSample.Classes.RemoveNode(loSample.Revenue, loRemoved, loKept));
            Assert.Same(loSample.Revenue, Assert.Single(loKept));
            Guid loTextItemKey = loSample.Paragraph.Nodes[0].Item.Key;
            // Removal succeeds with a fresh kept list. The paragraph leaves the tree, and its text
            // item leaves the store.
            Assert.True(loSample.Document.RemoveNode(loSample.Paragraph, loRemoved, loKept = new List<BaseNode>()));
            Assert.Null(loSample.Document.GetNodeByKey(loSample.Paragraph.Key));
            Assert.Null(loSample.DS.GetItemByKey(loTextItemKey));
        }

        [Fact]
        public void Condition_is_compiled_through_the_evaluator_and_switches_its_content()
        {
            Sample loSample = new Sample();
            ParagraphNode loInside = (ParagraphNode)loSample.BigRevenue.Nodes[0];
            // Before Compile, the condition reads false even though the value is 250.
            Assert.False(loSample.BigRevenue.Item.GetIfResult());

            // Compiled, the condition holds for 250, and its inner paragraph counts among the
            // chapter's paragraphs when walked with true.
            loSample.Compile();
            Assert.True(loSample.BigRevenue.Item.GetIfResult());
            Assert.Contains(loInside, loSample.Chapter.GetAllChildNodesByTypeRecursivly<ParagraphNode>(true));

            // After each value change, the test passes the new value on with
            // SetValueToExpressionEvaluator before reading the condition again.
            Sample.SetValue(loSample.Revenue.Item, 50m, DateTime.Now);
            loSample.Revenue.Item.SetValueToExpressionEvaluator();
            Assert.False(loSample.BigRevenue.Item.GetIfResult());
            // With 50, the condition is false and its paragraph drops out of the walk, yet the
            // chapter still counts as completed.
            Assert.DoesNotContain(loInside, loSample.Chapter.GetAllChildNodesByTypeRecursivly<ParagraphNode>(true));
            Assert.Equal(BaseBranchNode.BranchCompleteTypes.Completed, loSample.Chapter.IsBranchValuesCompleted());

            // An unanswered parameter leaves the condition false and the chapter incomplete.
            loSample.Revenue.Item.Assignment = null;
            loSample.Revenue.Item.SetValueToExpressionEvaluator();
            Assert.False(loSample.BigRevenue.Item.GetIfResult());
            Assert.Equal(BaseBranchNode.BranchCompleteTypes.NotCompleted, loSample.Chapter.IsBranchValuesCompleted());
        }

        [Fact]
        public void Condition_whose_code_only_warns_is_compiled()
        {
            Sample loSample = new Sample();
            // This Visual Basic code declares an unused variable, which only warns. The condition
            // u.Value > 100 still holds for 250.
            loSample.BigRevenue.Item.FunctionText = "Dim lnUnused As Integer : result = u.Value > 100";

            loSample.Compile();
            Assert.True(loSample.BigRevenue.Item.GetIfResult());
        }

        [Fact]
        public void Value_with_Windows_line_breaks_is_written_line_by_line()
        {
            Sample loSample = new Sample();
            StringVariableNode loAddress = loSample.Add<StringVariableNode>(loSample.Company, typeof(StringVariableItem), "Anschrift");
            // The value carries a Windows line break between its two lines.
            Sample.SetValue(loAddress.Item, "Hauptstraße 1\r\n12345 Musterstadt", DateTime.Now);
            ParagraphNode loParagraph = loSample.Add<ParagraphNode>(loSample.Chapter, typeof(ParagraphItem), "Adresse");
            loSample.Reference<StringVariableNode>(loParagraph, loAddress.Item);

            // Each \r\n comes out as a single \n.
            Assert.Equal("Hauptstraße 1\n12345 Musterstadt", ParagraphText(loParagraph));
        }

        [Fact]
        public void Values_series_merges_newer_values_into_another_container()
        {
            Sample loSource = new Sample(), loTarget = new Sample();
            Sample.SetValue(loSource.Revenue.Item, 300m, new DateTime(2024, 6, 1), "quelle");
            // Flags combine as bits. Historize and synchronize are used for every merge in this
            // test.
            int liFlags = (int)(MergeFlag.MF_HISTORIZEDATA | MergeFlag.MF_SYNCHRONIZE);

            // The series is filled from the source's whole class tree and merged into the target's
            // class tree, starting at its root.
            MergeResult loResult = Fill(loSource).MergePartial(loTarget.Classes, "anwender", loTarget.Classes.RootNode, liFlags);

            // Only the revenue item changes. The target takes the source's login quelle, not the
            // merging user anwender.
            Assert.Same(loTarget.Revenue.Item, Assert.Single(loResult.UpdatedItems));
            Assert.Equal(300m, Convert.ToDecimal(loTarget.Revenue.Item.Assignment.Value));
            Assert.Equal("quelle", loTarget.Revenue.Item.ValueModifyWinLogin);

            // An older value is skipped, unless time stamps are ignored.
            Sample.SetValue(loSource.Revenue.Item, 100m, new DateTime(2020, 1, 1));
            // The source value from 2020 is older than the target's value from 2024, so the merge
            // reports one skipped action and keeps 300.
            Assert.Single(Fill(loSource).MergePartial(loTarget.Classes, "anwender", loTarget.Classes.RootNode, liFlags).SkippedActions);
            Assert.Equal(300m, Convert.ToDecimal(loTarget.Revenue.Item.Assignment.Value));
            // Adding MF_IGNORETIMESTAMPS to the same flags applies the older value of 100.
            Fill(loSource).MergePartial(loTarget.Classes, "anwender", loTarget.Classes.RootNode, liFlags | (int)MergeFlag.MF_IGNORETIMESTAMPS);
            Assert.Equal(100m, Convert.ToDecimal(loTarget.Revenue.Item.Assignment.Value));
        }

        [Fact]
        public void Inverted_import_negates_the_value_in_each_target_and_not_in_the_dataset()
        {
            Sample loSource = new Sample(), loFirst = new Sample(), loSecond = new Sample();
            Sample.SetValue(loSource.Revenue.Item, 300m, new DateTime(2024, 6, 1));
            loFirst.Revenue.Item.InvertImportValue = loSecond.Revenue.Item.InvertImportValue = true;
            // One series is merged into two targets.
            ValuesSeries loSeries = Fill(loSource);

            loSeries.MergePartial(loFirst.Classes, "anwender", (BaseBranchNode)loFirst.Classes.RootNode, 0);
            loSeries.MergePartial(loSecond.Classes, "anwender", (BaseBranchNode)loSecond.Classes.RootNode, 0);

            // Both targets get -300, so the first merge did not negate the series' own value. Had
            // it done so, the second target would read 300.
            Assert.Equal(-300m, Convert.ToDecimal(loFirst.Revenue.Item.Assignment.Value));
            Assert.Equal(-300m, Convert.ToDecimal(loSecond.Revenue.Item.Assignment.Value));
        }

        /// <summary>
        /// Fills a value series from the whole class tree and passes it through its file form, as a dataset travels.
        /// </summary>
        private static ValuesSeries Fill(Sample poSource)
        {
            ValuesSeries loSeries = new ValuesSeries() { Name = "Werte" };
            // Fill takes the values at call time, which is why the value tests call Fill again
            // after each change to the source.
            loSeries.Fill(null, poSource.Classes, false, false);
            return (ValuesSeries)XMLFunctions.StringToObject(XMLFunctions.ObjectToString(loSeries), typeof(ValuesSeries));
        }

        [Fact]
        public void Permissions_series_hands_the_edit_permission_to_the_target()
        {
            Sample loSource = new Sample(), loTarget = new Sample();
            Guid loUser = Guid.NewGuid();
            // Gives the revenue variable one edit permission for a single user with read-write
            // access.
            loSource.Revenue.Item.Permissions = new List<BasePermission>() { new EditVariablePermission() { LegitimationType = LegitimationTypes.ByUser, LegitimatedID = loUser, AccessType = AccessTypes.ReadWriteAccess } };
            // The target starts without permissions, so the one found after Merge comes from the
            // series.
            Assert.Empty(loTarget.Classes.RootNode.GetDistinctPermissionsRecursivly());

            PermissionsSeries loSeries = new PermissionsSeries();
            loSeries.Fill(null, loSource.Classes);
            loSeries.Merge(loTarget.Classes, "anwender", 0);

            BasePermission loPermission = Assert.Single(loTarget.Classes.RootNode.GetDistinctPermissionsRecursivly());
            Assert.IsType<EditVariablePermission>(loPermission);
            Assert.Equal(loUser, loPermission.LegitimatedID);
            Assert.Equal(AccessTypes.ReadWriteAccess, loPermission.AccessType);
        }

        [Fact]
        public void Document_is_built_and_written_as_DOCX_and_HTML()
        {
            Sample loSample = new Sample();
            // Compiled so that the conditional paragraph, "Ein großer Umsatz.", is part of the
            // output.
            loSample.Compile();
            DocumentBuilder loBuilder = new DocumentBuilder();
            string lsTemplate = MakeTemplate(), lsDocx = Path.Combine(_Dir, "bericht.docx"), lsHtml = Path.Combine(_Dir, "vorschau.html");

            // Builds the document tree into the builder, which SaveDocX then writes against the
            // template.
            loBuilder.BuildWordDOM(false, false, loSample.Document.RootNode, _Dir, _Dir, _Dir, _Dir, "", null);
            // WordStyleInfos is static. It is set from the template only around SaveDocX and
            // cleared afterwards, so later tests do not build with these styles.
            lanneTec.Document.DOM.WordStyleInfos = DOCXGenerator.GetStyleSFromDOTX(lsTemplate);
            loBuilder.SaveDocX(lsTemplate, lsDocx);
            lanneTec.Document.DOM.WordStyleInfos = null;

            using (WordprocessingDocument loDoc = WordprocessingDocument.Open(lsDocx, false))
            {
                W.Body loBody = loDoc.MainDocumentPart.Document.Body;
                // Word numbers the chapters itself; the list's sub-point is on the next level.
                Assert.Equal(new[] { "Ergebnis", "Der Umsatz beträgt 250 Euro.", "Ein großer Umsatz.", "Posten", "250", "Erster Punkt", "Unterpunkt" },
                    loBody.Descendants<W.Paragraph>().Select(p => string.Concat(p.Descendants<W.Text>().Select(t => t.Text))));
                W.Paragraph[] laParagraphs = loBody.Descendants<W.Paragraph>().ToArray();
                // The heading carries the style id Ueberschrift1, which the template gives to the
                // style named dorvitec-paragraph-heading1.
                Assert.Equal("Ueberschrift1", laParagraphs[0].ParagraphProperties.ParagraphStyleId.Val.Value);
                // Index 6 is "Unterpunkt". Numbering levels count from 0, so 1 is the level below
                // the top.
                Assert.Equal(1, laParagraphs[6].ParagraphProperties.NumberingProperties.NumberingLevelReference.Val.Value);
                // Column widths 30 and 10 share the table's width three to one.
                int[] laGrid = loBody.Descendants<W.GridColumn>().Select(c => int.Parse(c.Width.Value)).ToArray();
                // The ratio is compared to two decimal places, so rounding in the integer grid
                // widths does not fail the check.
                Assert.Equal(3d, (double)laGrid[0] / laGrid[1], 2);
            }

            // The preview is built from the same root and saved as HTML that refers to the style
            // sheet vorlage.css.
            loBuilder.BuildPreviewDOM(false, false, loSample.Document.RootNode, _Dir, _Dir, _Dir);
            loBuilder.SaveHTML("vorlage.css", lsHtml);
            string lsPage = File.ReadAllText(lsHtml);
            // The chapter heading shows its number and a link built from the chapter's key.
            Assert.Contains(">1 Ergebnis <a href=\"http://docnodelink." + loSample.Chapter.Key, lsPage);
            Assert.Contains("<p class=\"dorvitec-paragraph-standard\">Der Umsatz beträgt 250 Euro.", lsPage);
            Assert.Contains("<ul class=\"dorvitec-paragraph-bullet2\">", lsPage);
        }

        /// <summary>
        /// A template with the heading and list styles the document names, and one section.
        /// </summary>
        private string MakeTemplate()
        {
            string lsPath = Path.Combine(_Dir, "vorlage.dotx");
            using (WordprocessingDocument loDoc = WordprocessingDocument.Create(lsPath, DocumentFormat.OpenXml.WordprocessingDocumentType.Template))
            {
                MainDocumentPart loMain = loDoc.AddMainDocumentPart();
                // The body holds only section properties, which give the page size and margins of
                // the one section.
                loMain.Document = new W.Document(new W.Body(new W.SectionProperties(new W.PageSize() { Width = 11906, Height = 16838 },
                    new W.PageMargin() { Top = 1417, Right = 1417, Bottom = 1134, Left = 1417 })));
                // The template has only two styles, each with a style name that differs from its
                // style id.
                loMain.AddNewPart<StyleDefinitionsPart>().Styles = new W.Styles(
                    new W.Style(new W.StyleName() { Val = "dorvitec-paragraph-heading1" }) { Type = W.StyleValues.Paragraph, StyleId = "Ueberschrift1" },
                    new W.Style(new W.StyleName() { Val = "dorvitec-table-standard" }) { Type = W.StyleValues.Table, StyleId = "Tabelle" });
            }
            return lsPath;
        }

        [Theory]
        [InlineData(BlockIndividualization.IndividualTextPositions.Before, "Eigener Text: 250\n\nDer Umsatz beträgt 250 Euro.")]
        [InlineData(BlockIndividualization.IndividualTextPositions.After, "Der Umsatz beträgt 250 Euro.\n\nEigener Text: 250")]
        [InlineData(BlockIndividualization.IndividualTextPositions.Replace, "Eigener Text: 250")]
        [InlineData(BlockIndividualization.IndividualTextPositions.Remove, "")]
        public void Individualization_stands_before_after_or_instead_of_the_block(BlockIndividualization.IndividualTextPositions pePosition, string psText)
        {
            Sample loSample = new Sample();
            // The revenue's reference string is embedded in the own text, where it resolves to
            // 250.
            string lsReference = loSample.Revenue.Item.ValueReferenceString(loSample.Revenue);
            loSample.Paragraph.Item.BlockIndividualization = new BlockIndividualization()
            {
                TextPosition = pePosition,
                Paragraphs = new List<UserParagraph>() { new UserParagraph() { Text = "Eigener Text: " + lsReference } }
            };

            // Own text and block are separated by a blank line. Replace keeps only the own text,
            // and Remove leaves nothing.
            Assert.Equal(psText, ParagraphText(loSample.Paragraph));
            // Built as references, the value stays a reference that the user can individualize again.
            if (pePosition == BlockIndividualization.IndividualTextPositions.Replace)
            {
                Assert.Equal("Eigener Text: " + lsReference, ParagraphText(loSample.Paragraph, true));
            }
        }

        [Fact]
        public void Hidden_blocks_write_nothing_and_a_hidden_cell_stays_empty()
        {
            Sample loSample = new Sample();
            // The third row's second cell, which holds the value 250.
            TableCellNode loCell = (TableCellNode)((TableRowNode)loSample.Table.Nodes[2]).Nodes[1];
            Assert.Equal("250", loCell.GetFullCellText(_Dir, "", "", false));

            // The hide flag is set on the paragraph, the cell and the list, and each text call
            // afterwards returns an empty string.
            loSample.Paragraph.Item.AdaptionFlags = new AdaptionItemFlags() { HideInDocumentFlag = true };
            loCell.Item.AdaptionFlags = new AdaptionItemFlags() { HideInDocumentFlag = true };
            loSample.List.Item.AdaptionFlags = new AdaptionItemFlags() { HideInDocumentFlag = true };

            Assert.Equal("", ParagraphText(loSample.Paragraph));
            // The hidden cell still yields a text, only an empty one.
            Assert.Equal("", loCell.GetFullCellText(_Dir, "", "", false));
            Assert.Equal("", loSample.List.GetFullListNodeText(_Dir, "", "", false, false));
        }

        [Fact]
        public void Adaption_paragraph_writes_its_adaptions_and_marks_lost_references()
        {
            Sample loSample = new Sample();
            AdaptionParagraphNode loAdaptions = loSample.Add<AdaptionParagraphNode>(loSample.Chapter, typeof(AdaptionParagraphItem), "Abschnitt");
            // The paragraph adaption contains a valid revenue reference and one keyed by a new
            // random GUID that no item has. That one is written as {Referenz nicht gefunden}.
            loAdaptions.Item.Adaptions = new List<BaseAdaption>()
            {
                new PargraphAdaption() { Text = "Umsatz " + loSample.Revenue.Item.ValueReferenceString(null) + ", Vorjahr <WERT:" + Guid.NewGuid() + "|>", MarginalieTitle = "Hinweis" },
                new PagebreakAdaption(),
                new TableAdaption() { CustomTable = new CustomTable() { Columns = { new CustomColumn() { WidthPercentage = 100 } },
                    Rows = { new CustomRow() { Cells = { new CustomCell() { Value = "Zelle", Justification = DOCXGenerator.JustificationTypes.Center } } } } } }
            };
            DocumentBuilder loBuilder = new DocumentBuilder();
            string lsHtml = Path.Combine(_Dir, "anpassung.html");

            // The preview is built from the adaption paragraph alone, not from the document root.
            loBuilder.BuildPreviewDOM(false, false, loAdaptions, _Dir, _Dir, _Dir);
            loBuilder.SaveHTML("vorlage.css", lsHtml);

            string lsPage = File.ReadAllText(lsHtml);
            // The marginal title Hinweis is expected in the comment paragraph style.
            Assert.Contains("<p class=\"dorvitec-paragraph-comment\">Hinweis", lsPage);
            Assert.Contains("<p class=\"dorvitec-paragraph-standard\">Umsatz 250, Vorjahr {Referenz nicht gefunden}", lsPage);
            // The centred custom cell is expected with align center and an empty class.
            Assert.Contains("<td class=\"\" align=\"center\">", lsPage);

            // A deleted adaption paragraph is no longer written.
            loAdaptions.Item.DeletedState = true;
            // Rebuilt and saved over the same file, so the check below reads the new output.
            loBuilder.BuildPreviewDOM(false, false, loAdaptions, _Dir, _Dir, _Dir);
            loBuilder.SaveHTML("vorlage.css", lsHtml);
            Assert.DoesNotContain("Umsatz", File.ReadAllText(lsHtml));
        }
    }
}
