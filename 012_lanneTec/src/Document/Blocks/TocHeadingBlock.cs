/*
 * Represents a heading that is both a table-of-contents target and a link to a document node. In
 * HTML it renders an h tag whose id is a per-instance GUID, followed by a link built from the node
 * GUID. GetHTMLTOCRefEntry produces the matching indented anchor for a contents list. A negative
 * level is resolved from the shared structure nesting level on the first GetHTML call. DOCX output
 * is a styled title paragraph, and the node link is appended to it only for one renderer type.
 */
using lanneTec.Document.Elements;
using lanneTec.Document.Generators;
using lanneTec.Document.Renderers;
using lanneTec.Elements;
using System;
using System.Collections.Generic;
using lanneTec.Document.Generators.Attributes;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using Attribute = lanneTec.Document.Generators.Attributes.Attribute;

namespace lanneTec.Document.Blocks
{
    public sealed class TOCHeadingBlock : Block
    {
        private int _Level;
        private string _Title;
        private Guid _HyperlinkNodeGuid;
        /// <summary>
        /// Generated once per instance, so each heading gets its own anchor id, and the contents
        /// entry and the h tag share the same value.
        /// </summary>
        private string _TOCId = Guid.NewGuid().ToString();
        public string TOCId
        {
            get
            {
                return _TOCId;
            }
        }

        public int Level
        {
            get
            {
                return _Level;
            }
            set
            {
                _Level = value;
            }
        }

        public string Title
        {
            get
            {
                return _Title;
            }
            set
            {
                _Title = value;
            }
        }

        public Guid HyperlinkNodeGuid
        {
            get
            {
                return _HyperlinkNodeGuid;
            }
            set
            {
                _HyperlinkNodeGuid = value;
            }
        }

        /// <summary>
        /// Indents with one em space per level above 1: level 3 gives two, while levels 1, 0 and
        /// the unresolved -1 give none, so calling this before GetHTML leaves a default-level
        /// heading unindented.
        /// </summary>
        internal string GetHTMLTOCRefEntry()
        {
            string lsIndent;

            lsIndent = "";

            for (int liIndex = 1; liIndex <= _Level - 1; liIndex++)
            {
                lsIndent += "&emsp;";
            }

            return lsIndent + "<a href=\"#" + _TOCId + "\">" + _Title + "</br></a>";
        }

        /// <summary>
        /// The default level of -1 means the level is taken from the nesting depth at the time the
        /// HTML is rendered.
        /// </summary>
        public TOCHeadingBlock(string psTitle, Guid poHyperlinkNodeGuid, int piLevel = -1, Attribute[] poAttributes = null) : base(poAttributes)
        {
            _Title = psTitle;
            _Level = piLevel;
            _HyperlinkNodeGuid = poHyperlinkNodeGuid;
        }

        public override string GetHTML()
        {
            // Writes the resolved level back into the field, so later calls keep it even if the
            // nesting level changes.
            if (_Level < 0)
            {
                _Level = _StructureContainerRunLevel;
            }

            // The link text is a space followed by the configured hyperlink string, and the URI
            // carries the target node's GUID in its host name.
            URIReference loURIReference = new URIReference(" " + ValbeTo.GlobalSettings.DocumentBuilder.HyperlinkStringRepresentation, new Uri("http://DocNodeLink." + _HyperlinkNodeGuid.ToString()), ValbeTo.GlobalSettings.DocumentBuilder.ColorDocumentLink);
            return "\n" +GetSyntaxTabString(_StructureContainerRunLevel) +  "<h" + _Level.ToString() + " id=\"" + _TOCId + "\">" + _Title + " " + loURIReference.GetHTML() + "</h" + _Level.ToString() + ">";
        }

        public override string GetPlainText()
        {
            return "\n" + _Title;
        }

        /// <summary>
        /// Ignores Level; the look of the heading comes only from the DOCXStyle attribute name.
        /// </summary>
        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            List<OpenXmlElement> laResult = new List<OpenXmlElement>();

            Run loRun = new Run( new OpenXmlElement[] { new Text(Title) } );
            Paragraph loParagraph = new Paragraph(new OpenXmlElement[] { loRun });
            DOCXGenerator.AddParagraphStyle(loParagraph, GetDOCXAttributeStyleName());

            // Only this renderer type gets the node link inside the heading paragraph; other
            // targets get the bare title.
            if (poDOM.TargetRenerer is GnosticeDOCXRenderer)
            {
                URIReference lpGnosticeHackLink = new URIReference(" " + ValbeTo.GlobalSettings.DocumentBuilder.HyperlinkStringRepresentation, new Uri("http://DocNodeLink." + _HyperlinkNodeGuid.ToString()), ValbeTo.GlobalSettings.DocumentBuilder.ColorDocumentLink);
                loParagraph.Append(new OpenXmlElement[] { lpGnosticeHackLink.GetDOCXLink() });
            }
            
            laResult.Add(loParagraph);
            return laResult;
        }
    }
}
