using System;
using System.Collections.Generic;
using System.Drawing;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using lanneTec.Document;
using lanneTec.Document.Elements;

namespace lanneTec.Elements
{
    /// <summary> 
    /// <para>This element defines an URI / referece within the DOM. And may be used both like a hyperlinl is HTML or
    /// or to express any other form of URI / URL.</para>
    /// </summary>
    public sealed class URIReference : Element
    {
        // Instance fields,...
        private System.Drawing.Color _Color = System.Drawing.Color.Black;

        private string _Text;
        private Uri _URI;
        /// <summary>
        /// LeadingSpace is only stored here and is never used by any output in this class.
        /// </summary>
        private TextPart.LeadingSpaceTypes _LeadingSpace;

        #region "Public properties"

        /// <summary>
        /// <para>Thr color of the text on the link</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="08/12/2008 9:45:58 PM">Created</revision>
        /// </revisionHistory>
        public System.Drawing.Color Color
        {
            get
            {
                return _Color;
            }
            set
            {
                _Color = value;
            }
        }

        /// <summary>
        /// <para>The text of the link as a <see cref="System.String"/></para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="04/06/2008 12:13:25 PM">Created</revision>
        /// </revisionHistory>
        public string Text
        {
            get
            {
                return _Text;
            }
            set
            {
                _Text = value;
            }
        }

        /// <summary>
        /// <para>The URI that is refered to by this element.</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="04/06/2008 12:13:25 PM">Created</revision>
        /// </revisionHistory>
        public Uri URI
        {
            get
            {
                return _URI;
            }
            set
            {
                _URI = value;
            }
        }

        public TextPart.LeadingSpaceTypes LeadingSpace
        {
            get
            {
                return _LeadingSpace;
            }
            set
            {
                _LeadingSpace = value;
            }
        }


        #endregion

        #region "Public methods"


        /// <summary>
        /// <para>Returns the element as a <see cref="System.String"/> containing HTML.</para>
        /// </summary>
        /// <returns> A <see cref="System.String"/> containing HTML suitable for inclusion in an HTML document
        ///  that represents the element.</returns>
        /// 
        /// <revisionHistory>
        /// <revision date="03/20/2008 10:23:45 AM">Created</revision>
        /// </revisionHistory>

        public override string GetHTML()
        {
            // The URI is encoded for the attribute. A browser reads it without tabs and line breaks:
            // if it then names a scheme other than web, mail or file (a script, say), the link gets
            // "#" instead. The link text goes through HTML preparation, and a null URI throws here.
            string lsHref = _URI.ToString();
            Uri loTarget;
            if (Uri.TryCreate(lsHref.Replace("\t", "").Replace("\r", "").Replace("\n", ""), UriKind.Absolute, out loTarget) && loTarget.Scheme != Uri.UriSchemeHttp && loTarget.Scheme != Uri.UriSchemeHttps && loTarget.Scheme != Uri.UriSchemeMailto && loTarget.Scheme != Uri.UriSchemeFile)
            {
                lsHref = "#";
            }
            return "<a href=\"" + System.Net.WebUtility.HtmlEncode(lsHref) + "\" style=\"color:" + ColorTranslator.ToHtml(Color) + ";\">" + lanneTec.Document.Generators.HTMLGenerator.PrepareForHTML(_Text) + "</a>";
        }

        /// <summary>
        /// <para>Returns the element as a <see cref="System.String"/> containing PlainText.</para>
        /// </summary>
        /// <returns> A <see cref="System.String"/> suitable for inclusion in an PlainText document
        ///  that represents the element.</returns>
        /// 
        /// <revisionHistory>
        /// <revision date="03/20/2008 10:23:45 AM">Created</revision>
        /// </revisionHistory>

        public override string GetPlainText()
        {
            // Plain text shows only the link text inside "(ref:...)". The URI itself is dropped.
            return "(ref:" + _Text + ")";
        }


        /// <summary>
        /// <para>Public constructor. Creates an new instance of the URIReference class with the values passed in as arguments.</para>
        /// </summary>
        /// 
        /// <param name="psText"> A <see cref="System.String" /> value that represents the text that is used as a link.</param>
        /// <param name="poUri"> An <see cref="System.Uri" /> object which is the URI to link to.</param> 
        /// 
        /// <revisionHistory>
        ///		<revision date="04/06/2008 12:13:25 PM">Created</revision>
        /// </revisionHistory>

        public URIReference(string psText, Uri poUri)
        {
            _Text = psText;
            _URI = poUri;
        }

        public URIReference(string psText, Uri poUri, System.Drawing.Color poColor)
        {
            _Text = psText;
            _URI = poUri;
            _Color = poColor;
        }


        #endregion

        #region "Public methods"


        /// <summary>
        /// <para>Prepares a DOCX ready hyperlink.</para>
        /// </summary>
        /// <revisionHistory>
        /// <revision date="08/12/2008 1:02:59 AM">Created</revision>
        /// </revisionHistory>

        public Hyperlink GetDOCXLink()
        {
            RunStyle poStyle = new RunStyle();
            poStyle.Val = "Hyperlink";

            DocumentFormat.OpenXml.Wordprocessing.Text poText = new DocumentFormat.OpenXml.Wordprocessing.Text(_Text);
            // Preserve keeps leading and trailing spaces in the link text, which would otherwise
            // be trimmed.
            poText.Space = SpaceProcessingModeValues.Preserve;

            Run poRun = new Run(
                poText);

            // The run properties hold the Hyperlink style and the link colour.
            poRun.RunProperties = new RunProperties(poStyle);
            poRun.RunProperties.Color = new DocumentFormat.OpenXml.Wordprocessing.Color();

            // The color is written as six hex digits with alpha left out. For example, Color.Black
            // gives "000000" and an RGB of (255, 128, 0) gives "FF8000".
            poRun.RunProperties.Color.Val = string.Format("{0:X2}{1:X2}{2:X2}", _Color.R, _Color.G, _Color.B);

            // Every call registers a new URI relationship in the package and uses the returned id
            // to link the hyperlink to it.
            string psUUID = lanneTec.Document.Generators.DOCXGenerator.AddUriPart(_URI);

            // History = true asks for the link to be recorded as visited in the word processor.
            return new Hyperlink(new ProofError() { Type = ProofingErrorValues.GrammarStart }, poRun)
            {
                History = true,
                Id = psUUID
            };
        }

        #endregion

        #region "Out of band type implementations"

        /// <summary> 
        /// <para>Returns the element as a <see cref="List"/> of <see cref="OpenXmlElement"/> items containing DOCX code suitable for inclusion in a DOCX represenation of a document.</para> 
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="08/15/2008 12:38:18 AM">Commented</revision>
        /// </revisionHistory> 
        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            return new List<OpenXmlElement>() { GetDOCXLink() };

        }

        #endregion

    }
}
