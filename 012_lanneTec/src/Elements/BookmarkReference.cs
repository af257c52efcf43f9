#region "Namespace using"

using System;
using System.Collections.Generic;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;

#endregion

namespace lanneTec.Elements
{
    #region "BookmarkReference"

    /// <summary>
    /// Reference to blocks and container bookmarks. Used by Word renderer. Bookmarks
    /// are inserted at the block and container levels and a set id matching these
    /// tags indicate the start of the block/container. Beginning and ending of the 
    /// block elements are not bookmarked.
    /// </summary>
    public sealed class BookmarkReference : Document.Elements.Element
    {
        #region "Member data fields"

        /// <summary>
        /// Both fields stay null only if set so after construction; the constructor always assigns
        /// them.
        /// </summary>
        private string? _Text;
        private string? _BookmarkId;

        #endregion

        #region "Property get/set"

        public string? Text 
        { 
            get
            { return this._Text; } 
            set
            { this._Text = value; }
        }

        public string? BookmarkId
        {
            get
            { return this._BookmarkId; }
            set
            { this._BookmarkId = value; }
        }


        #endregion

        #region "Constructors"

        public BookmarkReference(string psText, string psBookmarkId)
        {
            _Text = psText;
            _BookmarkId = psBookmarkId;
        }

        #endregion

        public override string GetHTML()
        {
            // The bookmark id goes into the href unescaped, so the link matches only when the id
            // equals the anchor name written for the target block or container.
            return "<a href=\"#" + this._BookmarkId + "\">" + Document.Generators.HTMLGenerator.PrepareForHTML(this._Text) + "</a>";
        }

        public override string GetPlainText()
        {
            // Plain text has no links, so only the reference text is kept, wrapped as "(ref:...)";
            // a null text yields "(ref:)".
            return "(ref:" + this._Text + ")";
        }

        /// <summary>
        /// Create a Word hyperlink to the target bookmark
        /// </summary>
        /// <returns></returns>
        public Hyperlink GetDOCXLink()
        {
            // The run uses the "Hyperlink" character style, so its look depends on that style
            // being defined in the Word document.
            Hyperlink oDOCXLink = new Hyperlink(
                new Run(
                    new RunProperties(new RunStyle { Val = "Hyperlink" }),
                    new Text(this._Text)
                    )
                )
            {
                // Anchor points at a bookmark inside the same document instead of an external
                // relationship, so no package relationship is needed.
                History = true,
                Anchor = this._BookmarkId
            };
            return oDOCXLink;
        }

        /// <summary>
        /// Always returns exactly one element, the hyperlink.
        /// </summary>
        public override List<OpenXmlElement>? GetDOCX(Document.DOM poDOM)
        {
            return new List<OpenXmlElement> 
                { this.GetDOCXLink() }
            ;
        }
    }

    #endregion

    #region "LineFeed"

    /// <summary>
    /// Forces a line feed at the current location
    /// </summary>
    public sealed class LineFeed : Document.Elements.Element
    {
        /// <summary>
        /// Exports the html contents of the element to an html stream
        /// as a <br/>.
        /// </summary>
        /// <returns></returns>
        public override string GetHTML()
        { return "<br/>"; }

        #region "GetExportFormat"

        /// <summary>
        /// Returns the export text as a line feed.
        /// </summary>
        /// <returns></returns>
        public override string GetPlainText()
        { return "\n"; }

        #endregion

        #region "GetDOCX"

        public override List<OpenXmlElement>? GetDOCX(Document.DOM poDOM)
        {
            List<OpenXmlElement> oOpenXMLElements = new List<OpenXmlElement>();
            // A plain Break with no type is a text wrapping line break in Word, which stays inside
            // the same paragraph.
            oOpenXMLElements.Add(new Run(new Break()));
            return oOpenXMLElements;
        }

        #endregion
    }

    #endregion

    #region "NonBreakableSpace"

    /// <summary>
    /// Inserts a non breakable space into the document.
    /// </summary>
    public sealed class NonBreakableSpace : Document.Elements.StyleableElement
    {
        #region "GetExportFormat"

        /// <summary>
        /// Exports the html contents of the element to an html stream
        /// as a space.
        /// </summary>
        public override string GetHTML()
        { return "&nbsp;"; }

        #endregion

        #region "GetExportFormat"

        /// <summary>
        /// Plain text has no non-breaking form, so an ordinary space is returned.
        /// </summary>
        public override string GetPlainText()
        { return " "; }

        #endregion

        #region "Constructors"

        public NonBreakableSpace(Document.Generators.Attributes.Attribute[]? poAttributes = null) : base(poAttributes)
        {

        }

        #endregion

        #region "GetDOCX"

        /// <summary>
        /// Returns an empty list, so this element adds nothing to the Word output.
        /// </summary>
        public override List<OpenXmlElement>? GetDOCX(Document.DOM poDOM)
        { 
            return new List<OpenXmlElement>();
        }

        #endregion

    }

    #endregion

    #region "PageBreak"

    /// <summary>
    /// Forces a physical pagebreak at the current location in the document
    /// </summary>
    public sealed class PageBreak : Document.Elements.Element
    {
        #region "GetExportFormat"

        /// <summary>
        /// Exports the html contents of the element to an html stream
        /// as a <hr/> in that HTML only uses <hr/> for page break.
        /// </summary>
        /// <returns></returns>
        public override string GetHTML()
        { return "<hr/>"; }
        #endregion

        #region "GetExportFormat"

        /// <summary>
        /// Plain text has no pages, so the break becomes a single newline, the same as a line feed.
        /// </summary>
        public override string GetPlainText()
        { return "\n"; }

        #endregion

        #region "PageBreak"

        private static int _BookmarkCounter;

        /// <summary>
        /// Constructor for page breaks.
        /// </summary>
        public PageBreak()
        {
        }

        #endregion

        #region "GetDOCX"

        public override List<OpenXmlElement>? GetDOCX(Document.DOM poDOM)
        {
            List<OpenXmlElement> oOpenXMLElements = new List<OpenXmlElement>();
            // The page break runs in its own Run so it can be placed among other runs of the
            // paragraph.
            Run oBreakRun = new Run(new Break { Type = BreakValues.Page });

            // A bookmark start and end pair is emitted after the break; Word requires a
            // bookmark start for a bookmark end to function.
            string sUniqueBookmarkID = System.Threading.Interlocked.Increment(ref _BookmarkCounter).ToString();
            // A new number per call keeps each bookmark id distinct when several page breaks are
            // rendered into one document.
            BookmarkStart oBookmarkStart = new BookmarkStart() { Name = "_PageBreak" + sUniqueBookmarkID, Id = sUniqueBookmarkID };
            BookmarkEnd oBookmarkEnd = new BookmarkEnd() { Id = sUniqueBookmarkID };

            // The order is break, bookmark start, bookmark end; the bookmark pair is empty and
            // sits right after the break.
            oOpenXMLElements.Add(oBreakRun);
            oOpenXMLElements.Add(oBookmarkStart);
            oOpenXMLElements.Add(oBookmarkEnd);
            return oOpenXMLElements;
        }

        #endregion
    }

    #endregion

    #region "Tab"

    /// <summary>
    /// Inserts a tab into the document.
    /// </summary>
    public sealed class Tab : Document.Elements.Element
    {
        #region "GetExportFormat"

        /// <summary>
        /// Exports the html contents of the element to an html stream
        /// as a tab tag.
        /// </summary>
        /// <returns></returns>
        public override string GetHTML()
        { return "<tab id=t1>"; }

        #endregion

        #region "GetExportFormat"

        /// <summary>
        /// HTML has no tab character, so the HTML and plain text outputs differ on purpose.
        /// </summary>
        public override string GetPlainText()
            {return "\t"; }

        #endregion

        #region "Tab"

        /// <summary>
        /// Constructor for tabs.
        /// </summary>
        public Tab()
        {

        }

        #endregion

        #region "GetDOCX"

        public override List<OpenXmlElement>? GetDOCX(Document.DOM poDOM)
        {
            List<OpenXmlElement> oOpenXMLElements = new List<OpenXmlElement>();
            // TabChar moves to the next tab stop set by the paragraph, unlike a literal tab in the
            // text.
            oOpenXMLElements.Add(new Run(new TabChar()));
            return oOpenXMLElements;
        }

        #endregion
    }

    #endregion

    #region "TextPart"

    /// <summary>
    /// The basic building block element for text.
    /// </summary>
    public sealed class TextPart : Document.Elements.Element
    {
        #region "LeadingSpaceTypes"

        /// <summary>
        /// Modes for handling leading space. Each type handles the leading space in 
        /// a slightly different way.
        /// </summary>
        public enum LeadingSpaceTypes
        {
            Parent,   // Inherits the leading space setting of its parent element
            Always,   // Inserts a single space before the element's text
            Never     // Ensures there is no space before the text of this element
        }

        #endregion

        #region "Member data fields"

        /// <summary>
        /// Parent is the default, so a text part follows its parent's leading space setting unless
        /// one is set.
        /// </summary>
        private LeadingSpaceTypes _LeadingSpace = LeadingSpaceTypes.Parent;
        private string? _Text;
        /// <summary>
        /// Black is taken to mean "no explicit color": the Word export writes no color for it.
        /// </summary>
        private System.Drawing.Color _RunColor = System.Drawing.Color.Black;
        private bool _Preserve;
        /// <summary>
        /// Starts as an empty string; it is passed to AddRunStyle as it stands.
        /// </summary>
        private string? _CharacterStyleName = "";

        #endregion

        #region "Property get/set"

        /// <summary>
        /// (singleLeading = true) causes this element's export to place a single space
        /// before its text regardless of what the element to the left provided. Use
        /// this for normal strings without punctuation.
        /// </summary>
        public LeadingSpaceTypes LeadingSpace 
        {
            get
            { return this._LeadingSpace; }
            set
            { this._LeadingSpace = value; }
        }

        /// <summary>
        /// Gets/Sets the textpart's run color.
        /// </summary>
        public System.Drawing.Color RunColor
        {
            get { return this._RunColor; }
            set { this._RunColor = value; }
        }

        /// <summary>
        /// Gets/sets the text this element will display/export as
        /// </summary>
        public string? Text 
        {
            get
                { return this._Text;}
            set
                { this._Text = value; } 
        }

        /// <summary>
        /// Should we allow any leading or trailing spaces in the text to emerge
        /// in its export? Leading/Trailing spaces are often important
        /// in displaying rich text.
        /// </summary>
        public bool Preserve
        {
            get
            { return this._Preserve; }
            set
            { this._Preserve = value; }
        }

        /// <summary>
        /// The name of a style to be used as a character style for this run
        /// </summary>
        public string? CharacterStyleName
        { 
            get { return this._CharacterStyleName; }
            set { this._CharacterStyleName = value; }
        }


        #endregion

        public override string? GetHTML()
        {
            // Only the text is escaped; RunColor, CharacterStyleName and LeadingSpace do not show
            // up in the HTML.
            return Document.Generators.HTMLGenerator.PrepareForHTML(_Text);
        }

        public override string? GetPlainText()
        {
            return this._Text;
        }

        #region "Constructors"

        /// <summary>
        /// Color stays black, so the Word run gets no explicit color.
        /// </summary>
        public TextPart(string psText, bool pbPreserve = false)
        {
            this._Text = psText;
            _Preserve = pbPreserve;
        }

        public TextPart(string psText, System.Drawing.Color poRunColor, bool pbPreserve = false)
        {
            this._Text = psText;
            _Preserve = pbPreserve;
            this._RunColor = poRunColor;
        }

        #endregion

        #region "GetDOCX"

        private OpenXmlElement GetElementsAsContainerText(System.Drawing.Color poRunColor)
        {

            // Regular element text - all we have to do is turn the text into XML
            OpenXmlElement oElement;
            Run oTextRun;

            Text oText = new Text(this.Text);
            // xml:space="preserve" keeps leading and trailing spaces, whatever Preserve is.
            oText.Space = SpaceProcessingModeValues.Preserve;

            oTextRun = new Run(oText);

            // Compared as a Color value, so a color with the same RGB but built another way, such
            // as FromArgb(0,0,0), is not equal and still gets a color written.
            if (poRunColor != System.Drawing.Color.Black)
            {
                oTextRun.RunProperties = new RunProperties();
                oTextRun.RunProperties.Color = new Color();
                // Word wants hex RGB with no '#': for example R=255, G=128, B=0 gives "FF8000".
                oTextRun.RunProperties.Color.Val = String.Format("{0:X2}{1:X2}{2:X2}", poRunColor.R, poRunColor.G, poRunColor.B);
            }

            lanneTec.Document.Generators.DOCXGenerator.AddRunStyle(oTextRun, this._CharacterStyleName);

            oElement = oTextRun;
            
            return oElement;
        }

        /// <summary>
        /// List text ignores RunColor; only the character style is used.
        /// </summary>
        private OpenXmlElement GetElementsAsListText()
        {
            // Regular element text - all we have to do is turn the text into XML
            OpenXmlElement oElement;
            Run oTextRun;

            Text oText = new Text(this.Text);
            oText.Space = SpaceProcessingModeValues.Preserve;

            oTextRun = new Run(oText);

            lanneTec.Document.Generators.DOCXGenerator.AddRunStyle(oTextRun, this._CharacterStyleName);

            oElement = oTextRun;

            return oElement;
        }

        private OpenXmlElement GetElementAsCellText(System.Drawing.Color poRunColor)
        {

            // For now we are ignoring ListRunLevel since tables don't support elements with embedded return
            // XML that come from ListRunLevel.
            return GetElementsAsContainerText(poRunColor);
        }

        public override List<OpenXmlElement>? GetDOCX(Document.DOM poDOM)
        {
            List<OpenXmlElement> oOpenXMLElements = new List<OpenXmlElement>();

            // List level wins over table level, so text in a list inside a table loses its color.
            if (_ListRunLevel > 0)
            {
                oOpenXMLElements.Add(this.GetElementsAsListText());
            }
            else if (_TableRunLevel > 0)
            {
                oOpenXMLElements.Add(this.GetElementAsCellText(this._RunColor));
            }
            else
            {
                oOpenXMLElements.Add(this.GetElementsAsContainerText(this._RunColor));
            }
            return oOpenXMLElements;
        }

        #endregion
    }

    #endregion
}
