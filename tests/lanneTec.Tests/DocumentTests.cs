/*
 * Drives the lanneTec document pipeline end to end. A DOM is filled with structure containers of
 * blocks (paragraphs with text, links, footnotes and page breaks, lists, tables, sections and
 * images) and handed to the HTML, plain-text or DOCX generator, whose output is read back and
 * checked. DOCX runs use a template built here with the Open XML SDK; the output is checked
 * element by element and must produce no messages from the Office 2010 validator. Each test works
 * in its own temp folder, which Dispose deletes with all its contents.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Validation;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document.DOCXStyles;
using lanneTec.Document.Generators;
using lanneTec.Document.Generators.Attributes;
using lanneTec.Document.Renderers;
using lanneTec.Elements;
using Xunit;
using W = DocumentFormat.OpenXml.Wordprocessing;
using Attribute = lanneTec.Document.Generators.Attributes.Attribute;

// The generators share static run levels and DOCX state, so these tests run one after another.
[CollectionDefinition("lanneTec", DisableParallelization = true)]
public class LanneTecCollection { }

[Collection("lanneTec")]
public class DocumentTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new class instance for each test, so every test gets a fresh folder for
    /// images, templates and outputs.
    /// </summary>
    private readonly string _Dir = Path.Combine(Path.GetTempPath(), "lannetec-" + Guid.NewGuid().ToString("N"));

    public DocumentTests()
    {
        Directory.CreateDirectory(_Dir);
    }

    public void Dispose() => Directory.Delete(_Dir, true);

    /// <summary>
    /// Wraps one DOCXStyle that names a template style by its display name. The DOCX output later
    /// carries the matching style ID instead.
    /// </summary>
    private static Attribute[] Style(string psName) => new Attribute[] { new DOCXStyle(psName) };

    private static ParagraphBlock Para(params lanneTec.Document.Elements.Element[] poElements) => new ParagraphBlock(poElements);

    /// <summary>
    /// Paragraphs with a hyperlink and two footnotes, a list, a table and an image, for Word.
    /// </summary>
    private DOM BuildDOM()
    {
        string lsImage = Path.Combine(_Dir, "bild.png");
        // A real 40×20 PNG is written because the DOCX output embeds it as an image part and the
        // HTML refers to it by file name.
        using (Bitmap loBitmap = new Bitmap(40, 20))
        {
            loBitmap.Save(lsImage, System.Drawing.Imaging.ImageFormat.Png);
        }

        StructureContainer loContainer = new StructureContainer();
        // The first paragraph carries a style, a hyperlink and a footnote, so style lookup,
        // hyperlink relationships and footnote numbering are all reached from one document.
        loContainer.AddBlock(new ParagraphBlock(new lanneTec.Document.Elements.Element[] {
            new TextPart("Erster Absatz"), new TextPart(","),
            new URIReference("Link", new Uri("http://example.org/")), new FootnoteReference("Fußnote eins") }, Style("Standard Absatz")));
        loContainer.AddBlock(Para(new TextPart("Zweiter Absatz"), new FootnoteReference("Fußnote zwei")));
        loContainer.AddBlock(new ListBlock(new[] {
            new ListItemBlock(new[] { Para(new TextPart("Punkt eins")) }),
            new ListItemBlock(new[] { Para(new TextPart("Punkt zwei")) }) }, Style("Aufzählung")));
        TableBlock loTable = new TableBlock(new[] { new TableRowBlock(new[] {
            new TableCellBlock(new[] { Para(new TextPart("A1")) }), new TableCellBlock(new[] { Para(new TextPart("B1")) }) }) }, Style("Tabellenraster"));
        // Percent shares per column, which the DOCX output turns into grid widths from the
        // printable page width.
        loTable.ColumnSizePercentDefinitions.AddRange(new double[] { 40, 60 });
        loContainer.AddBlock(loTable);
        loContainer.AddBlock(Para(new lanneTec.Elements.Image(lsImage, "Ein Bild")));

        // Only the working folder and a WordRenderer are passed; the other constructor arguments
        // stay null.
        DOM loDOM = new DOM(_Dir, null, null, null, null, new WordRenderer(), null);
        loDOM.AddStructureContainer(loContainer);
        return loDOM;
    }

    /// <summary>
    /// A small template: A4 with 2.5 cm margins, named styles, and a placeholder split over two
    /// runs as Word often stores it.
    /// </summary>
    private string MakeTemplate()
    {
        string lsPath = Path.Combine(_Dir, "vorlage.dotx");
        // The file is created as a template type, and the DOCX test checks that the output is a
        // plain Document instead.
        using (WordprocessingDocument loDoc = WordprocessingDocument.Create(lsPath, WordprocessingDocumentType.Template))
        {
            MainDocumentPart loMain = loDoc.AddMainDocumentPart();
            // The placeholder "[Kunde]" is split over two runs as "[Ku" and "nde]". Sizes are in
            // twips: A4 is 11906 × 16838 and 1417 is 2.5 cm, and the table width tests derive from
            // these values.
            loMain.Document = new W.Document(new W.Body(
                new W.Paragraph(new W.Run(new W.Text("Kunde: [Ku")), new W.Run(new W.Text("nde], [Jahr]/[Jahr]"))),
                new W.SectionProperties(new W.PageSize() { Width = 11906, Height = 16838 },
                    new W.PageMargin() { Top = 1417, Right = 1417, Bottom = 1134, Left = 1417 })));
            StyleDefinitionsPart loStyles = loMain.AddNewPart<StyleDefinitionsPart>();
            // Every style ID differs from its display name, so the tests can tell which one
            // reaches the output. The numbering style is one that GetStyleSFromDOTX skips.
            loStyles.Styles = new W.Styles(
                new W.Style(new W.StyleName() { Val = "Standard Absatz" },
                    new W.StyleParagraphProperties(new W.Shading() { Val = W.ShadingPatternValues.Clear, Fill = "D9D9D9" }))
                { Type = W.StyleValues.Paragraph, StyleId = "StandardAbsatz" },
                new W.Style(new W.StyleName() { Val = "Hyperlink" }) { Type = W.StyleValues.Character, StyleId = "Hyperlink" },
                new W.Style(new W.StyleName() { Val = "Table Grid" }) { Type = W.StyleValues.Table, StyleId = "Tabellenraster" },
                new W.Style(new W.StyleName() { Val = "No List" }) { Type = W.StyleValues.Numbering, StyleId = "KeineListe" });
        }
        return lsPath;
    }

    [Fact]
    public void HTMLGenerator_WritesThePageWithEveryBlock()
    {
        string lsOut = Path.Combine(_Dir, "out.html");
        // The stylesheet name is written into the page as given.
        new HTMLGenerator().CreateAsFile(BuildDOM(), "vorlage.css", lsOut);

        string lsHTML = File.ReadAllText(lsOut);
        Assert.StartsWith("<html>", lsHTML);
        Assert.Contains("href=\"vorlage.css\"", lsHTML);
        // In HTML the comma is joined straight to the anchor. The DOCX text further down shows a
        // space before "Link" instead.
        Assert.Contains("Erster Absatz,<a href=\"http://example.org/\"", lsHTML);
        // Blocks without a style get an empty class attribute, and the list item tag is followed
        // by a newline.
        Assert.Contains("<li class=\"\">\n", lsHTML);
        Assert.Contains("<td class=\"\">", lsHTML);
        Assert.Contains("B1", lsHTML);
        Assert.Contains("bild.png\" width=\"100%\">", lsHTML);
        Assert.EndsWith("</body></html>", lsHTML);
    }

    [Fact]
    public void HTMLGenerator_WrapsTwoContainersInOnePage()
    {
        DOM loDOM = new DOM(_Dir, null, null, null, null, new WordRenderer(), null);
        loDOM.AddStructureContainer(new StructureContainer(new Block[] { Para(new TextPart("eins")) }));
        loDOM.AddStructureContainer(new StructureContainer(new Block[] { Para(new TextPart("zwei")) }));

        string lsHTML = new HTMLGenerator().GetDebugText(loDOM, "vorlage.css");

        // Splitting on "<html>" and skipping the first piece leaves one piece per occurrence. This
        // proves exactly one page wraps both containers, in the order they were added.
        Assert.Single(lsHTML.Split(new[] { "<html>" }, StringSplitOptions.None).Skip(1));
        Assert.True(lsHTML.IndexOf("eins") < lsHTML.IndexOf("zwei"));
    }

    [Fact]
    public void HTMLGenerator_LinkWithQuotesInItsAddress_KeepsThemInTheAttribute()
    {
        DOM loDOM = new DOM(_Dir, null, null, null, null, new WordRenderer(), null);
        loDOM.AddStructureContainer(new StructureContainer(new Block[] { Para(new URIReference("Suche", new Uri("http://example.org/suche?q=\"Bilanz\""))) }));

        string lsHTML = new HTMLGenerator().GetDebugText(loDOM, "vorlage.css");

        // Quotes in the URI are escaped as &quot;, so they do not end the href attribute early.
        Assert.Contains("<a href=\"http://example.org/suche?q=&quot;Bilanz&quot;\" style=", lsHTML);
    }

    [Fact]
    public void TXTGenerator_WritesThePlainText()
    {
        string lsText = new TXTGenerator().GetDebugText(BuildDOM());

        // Plain text writes a link as "(ref: text)" and separates paragraphs with a blank line.
        // List items start with "* ", table cells are joined by "|", and an image appears as its
        // description. Footnote text does not appear between the paragraphs.
        Assert.StartsWith("Erster Absatz,(ref: Link)\n\nZweiter Absatz", lsText);
        Assert.Contains("* Punkt eins\n* Punkt zwei", lsText);
        Assert.Contains("A1|B1", lsText);
        Assert.EndsWith("Ein Bild", lsText);
    }

    [Fact]
    public void GetStyleSFromDOTX_ReadsParagraphCharacterAndTableStyles()
    {
        List<BaseDOCXStyleItem> loStyles = DOCXGenerator.GetStyleSFromDOTX(MakeTemplate());

        // Only paragraph, character and table styles are read, in template order. The numbering
        // style "KeineListe" is skipped, and the ID and display name are kept apart.
        Assert.Equal(new[] { "StandardAbsatz", "Hyperlink", "Tabellenraster" }, loStyles.Select(s => s.ID));
        ParagraphDOCXStyle loParagraph = Assert.IsType<ParagraphDOCXStyle>(loStyles[0]);
        Assert.Equal("Standard Absatz", loParagraph.Name);
        Assert.Equal("D9D9D9", loParagraph.ShadingProperties.Fill);
        Assert.IsType<CharacterDOCXStyle>(loStyles[1]);
        Assert.Equal("Table", loStyles[2].Type);
    }

    [Fact]
    public void DOCXGenerator_CreatesAValidDocumentFromTheTemplate()
    {
        string lsTemplate = MakeTemplate();
        string lsOut = Path.Combine(_Dir, "out.docx");
        DOM loDOM = BuildDOM();
        // The generator resolves style names through this static list, so it must be filled from
        // the same template before CreateAsFile runs.
        DOM.WordStyleInfos = DOCXGenerator.GetStyleSFromDOTX(lsTemplate);

        new DOCXGenerator().CreateAsFile(loDOM, lsTemplate, lsOut);

        using (WordprocessingDocument loDoc = WordprocessingDocument.Open(lsOut, false))
        {
            Assert.Equal(WordprocessingDocumentType.Document, loDoc.DocumentType);
            MainDocumentPart loMain = loDoc.MainDocumentPart;
            W.Body loBody = loMain.Document.Body;
            Assert.IsType<W.SectionProperties>(loBody.LastChild);
            // Descendants include the table cell paragraphs. The template's own paragraph comes
            // first, with its split placeholder joined. The image paragraph has no text, hence the
            // final empty string.
            Assert.Equal(new[] { "Kunde: [Kunde], [Jahr]/[Jahr]", "Erster Absatz, Link", "Zweiter Absatz", "Punkt eins", "Punkt zwei", "A1", "B1", "" },
                loBody.Descendants<W.Paragraph>().Select(p => string.Concat(p.Descendants<W.Text>().Select(t => t.Text))));

            // The style name is looked up in the template's styles; the list keeps its level.
            W.Paragraph[] laParagraphs = loBody.Elements<W.Paragraph>().ToArray();
            // Elements lists only direct children, so index 1 is the first block paragraph and
            // index 3 is the first list item. The table is not a paragraph and does not shift
            // these indexes.
            Assert.Equal("StandardAbsatz", laParagraphs[1].ParagraphProperties.ParagraphStyleId.Val.Value);
            Assert.Equal(0, laParagraphs[3].ParagraphProperties.NumberingProperties.NumberingLevelReference.Val.Value);

            // Footnotes follow the two separators and are numbered from 1.
            W.Footnote[] laFootnotes = loMain.FootnotesPart.Footnotes.Elements<W.Footnote>().ToArray();
            // InnerText joins the reference number and the note text. The first reference in the
            // body must point at the first real footnote, not at a separator.
            Assert.Equal(new[] { "1 Fußnote eins", "2 Fußnote zwei" }, laFootnotes.Skip(2).Select(f => f.InnerText));
            Assert.Equal(laFootnotes[2].Id.Value, loBody.Descendants<W.FootnoteReference>().First().Id.Value);

            // Columns share the printable width: 11906 - 2 * 1417 = 9072 twips.
            Assert.Equal(new[] { "3629", "5443" }, loBody.Descendants<W.GridColumn>().Select(c => c.Width.Value));
            Assert.Single(loMain.ImageParts);
            Assert.Equal(new Uri("http://example.org/"), loMain.HyperlinkRelationships.Single().Uri);

            // Joining every validation error into one string shows all messages in a single
            // failure. The empty string means there were none.
            Assert.Equal("", string.Join("\n", new OpenXmlValidator(FileFormatVersions.Office2010).Validate(loDoc).Select(e => e.Description + " @ " + e.Path.XPath)));
        }
    }

    [Fact]
    public void DOCXGenerator_ShadedCellWithAWidth_GivesAValidDocument()
    {
        string lsTemplate = MakeTemplate();
        string lsOut = Path.Combine(_Dir, "schattiert.docx");
        // The second argument gives the cell a width of 100. Combined with shading, the cell must
        // still be schema-valid.
        TableCellBlock loCell = new TableCellBlock(new[] { Para(new TextPart("grau")) }, 100) { ShadingProperties = new ShadingDOCXProperties { Color = "auto", Fill = "D9D9D9" } };
        TableBlock loTable = new TableBlock(new[] { new TableRowBlock(new[] { loCell }) });
        loTable.ColumnSizePercentDefinitions.Add(100);
        // Word's output and the preview's.
        foreach (Renderer loRenderer in new Renderer[] { new WordRenderer(), new GnosticeDOCXRenderer() })
        {
            // The same table object goes into a new DOM for each renderer, and the output file is
            // overwritten on each pass.
            DOM loDOM = new DOM(_Dir, null, null, null, null, loRenderer, null);
            loDOM.AddStructureContainer(new StructureContainer(new Block[] { loTable }));

            new DOCXGenerator().CreateAsFile(loDOM, lsTemplate, lsOut);

            using (WordprocessingDocument loDoc = WordprocessingDocument.Open(lsOut, false))
                Assert.Equal("", string.Join("\n", new OpenXmlValidator(FileFormatVersions.Office2010).Validate(loDoc).Select(e => e.Description + " @ " + e.Path.XPath)));
        }
    }

    [Fact]
    public void DOCXGenerator_LandscapeSectionWidensTheFollowingTablesAndTablesNeedColumns()
    {
        string lsTemplate = MakeTemplate();
        TableBlock loTable = new TableBlock(new[] { new TableRowBlock(new[] { new TableCellBlock(new[] { Para(new TextPart("quer")) }) }) });
        loTable.ColumnSizePercentDefinitions.Add(100);
        // A section block switching to a landscape next section comes before the table, so the
        // table is laid out on the landscape page.
        StructureContainer loContainer = new StructureContainer(new Block[] { new SectionBlock() { SectionType = DOCXGenerator.SectionTypes.NextLandscape }, loTable });
        DOM loDOM = new DOM(_Dir, null, null, null, null, new WordRenderer(), null);
        loDOM.AddStructureContainer(loContainer);
        string lsOut = Path.Combine(_Dir, "quer.docx");

        new DOCXGenerator().CreateAsFile(loDOM, lsTemplate, lsOut);

        using (WordprocessingDocument loDoc = WordprocessingDocument.Open(lsOut, false))
        {
            W.Body loBody = loDoc.MainDocumentPart.Document.Body;
            // For Word the section paragraph closes the portrait section before the landscape one.
            Assert.Equal(W.PageOrientationValues.Portrait, loBody.Elements<W.Paragraph>().Last().Descendants<W.PageSize>().Single().Orient.Value);
            // In landscape the A4 height becomes the width: 16838 − 1417 − 1417 = 14004 twips for
            // the single full-width column.
            Assert.Equal("14004", loBody.Descendants<W.GridColumn>().Single().Width.Value);
        }

        loTable.ColumnSizePercentDefinitions.Clear();
        // With its column percentages cleared, the same table makes the generator throw a plain
        // Exception.
        Assert.Throws<Exception>(() => new DOCXGenerator().CreateAsFile(loDOM, lsTemplate, lsOut));
    }

    [Fact]
    public void DOCXGenerator_TwoPageBreaks_GiveAValidDocument()
    {
        string lsTemplate = MakeTemplate();
        string lsOut = Path.Combine(_Dir, "umbruch.docx");
        DOM loDOM = new DOM(_Dir, null, null, null, null, new WordRenderer(), null);
        // The second break is the last element of its paragraph, and the document must still
        // validate.
        loDOM.AddStructureContainer(new StructureContainer(new Block[] { Para(new TextPart("eins"), new PageBreak(), new TextPart("zwei"), new PageBreak()) }));

        new DOCXGenerator().CreateAsFile(loDOM, lsTemplate, lsOut);

        using (WordprocessingDocument loDoc = WordprocessingDocument.Open(lsOut, false))
            Assert.Equal("", string.Join("\n", new OpenXmlValidator(FileFormatVersions.Office2010).Validate(loDoc).Select(e => e.Description + " @ " + e.Path.XPath)));
    }

    [Fact]
    public void ReplacePlaceholderWithValues_ReplacesEveryPlaceholderAlsoWhenSplit()
    {
        string lsTemplate = MakeTemplate();
        string lsOut = Path.Combine(_Dir, "platzhalter.docx");
        new DOCXGenerator().CreateAsFile(new DOM(_Dir, null, null, null, null, new WordRenderer(), null), lsTemplate, lsOut);

        // The value for [Kunde] contains the placeholder itself yet stays as written, so each
        // occurrence is replaced only once. [Jahr] occurs twice and both occurrences are replaced.
        DOCXGenerator.ReplacePlaceholderWithValues(lsOut, new List<Tuple<string, string>> {
            Tuple.Create("[Kunde]", "Muster [Kunde] AG"), Tuple.Create("[Jahr]", "2024") });

        using (WordprocessingDocument loDoc = WordprocessingDocument.Open(lsOut, false))
        {
            // The first paragraph is the template's own, whose placeholder was split over two
            // runs.
            Assert.Equal("Kunde: Muster [Kunde] AG, 2024/2024", loDoc.MainDocumentPart.Document.Body.GetFirstChild<W.Paragraph>().InnerText);
        }
    }
}
