/*
 * Renders a horizontal rule in three output formats: a line of 70 hyphens as plain text, an
 * indented <hr> tag as HTML, and a single paragraph as DOCX. The HTML and DOCX paths raise the
 * shared static run-level counters on Element while they work and lower them again before
 * returning, so elements rendered afterwards see the same levels as before. In DOCX the target
 * renderer decides the form. For GnosticeDOCXRenderer it is a centered run of 50 line characters
 * in LineColor. For any other renderer it is an empty paragraph with a black bottom border.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using lanneTec.Document.Generators.Attributes;
using lanneTec.Document.Renderers;

namespace lanneTec.Document.Blocks
{
	public sealed class HorizontalLineBlock : Block
    {
        public override string GetPlainText()
        {
            // Fixed width of 70 hyphens, independent of the color or any attributes.
            return new System.Text.StringBuilder().Append('-', 70).ToString(); 
        }
        public override string GetHTML()
        {
            // The level is read before the increment, so the <hr> is indented at the caller's
            // depth; each increment below is paired with a decrement before returning.
            int lastSyntaxTabsCount = Elements.Element._SyntaxTabRunLevel;
            Elements.Element._SyntaxTabRunLevel++;
            Elements.Element._ParagraphContainerRunLevel++;
            var lsReturn = "\n" + GetSyntaxTabString(lastSyntaxTabsCount) + "<hr>\n";
            Elements.Element._SyntaxTabRunLevel--;
            Elements.Element._ParagraphContainerRunLevel--;
            return lsReturn;
        }
        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            List<OpenXmlElement> loReturn = new List<OpenXmlElement>();
            // A rule is a paragraph of its own, and DOCX paragraphs cannot nest, so rendering
            // inside another paragraph (level above zero) throws before the counter is touched.
            if (Elements.Element._ParagraphContainerRunLevel > 0)
            {
                throw new Exception("Kaskadierende Paragraphen sind in DOCX nicht erlaubt!");
            }
            Elements.Element._ParagraphContainerRunLevel++;


            DocumentFormat.OpenXml.Wordprocessing.Paragraph loParagraph = new DocumentFormat.OpenXml.Wordprocessing.Paragraph();
            if(poDOM.TargetRenerer is GnosticeDOCXRenderer)
            {
                var loParaProps=new DocumentFormat.OpenXml.Wordprocessing.ParagraphProperties();

                loParagraph.Append(loParaProps);
                loParaProps.Append(new DocumentFormat.OpenXml.Wordprocessing.Justification() { Val = DocumentFormat.OpenXml.Wordprocessing.JustificationValues.Center });
                // Before = "0" removes the space above the rule paragraph.
                loParaProps.SpacingBetweenLines = new DocumentFormat.OpenXml.Wordprocessing.SpacingBetweenLines() { Before = "0" };

                DocumentFormat.OpenXml.Wordprocessing.Text loText = new DocumentFormat.OpenXml.Wordprocessing.Text(new System.Text.StringBuilder().Append('⎯', 50).ToString());
                DocumentFormat.OpenXml.Wordprocessing.Run loRun = new DocumentFormat.OpenXml.Wordprocessing.Run(loText);

                loRun.RunProperties=new DocumentFormat.OpenXml.Wordprocessing.RunProperties();
                loRun.RunProperties.Color=new DocumentFormat.OpenXml.Wordprocessing.Color();
                // Formats the color as six hex digits without alpha; for example R=255, G=128, B=0
                // gives "FF8000".
                loRun.RunProperties.Color.Val=string.Format("{0:X2}{1:X2}{2:X2}",this.LineColor.R,this.LineColor.G,this.LineColor.B);

                loParagraph.Append(loRun);
                
            }
            else
            {
                DocumentFormat.OpenXml.Wordprocessing.ParagraphProperties loPara = new DocumentFormat.OpenXml.Wordprocessing.ParagraphProperties();
                DocumentFormat.OpenXml.Wordprocessing.ParagraphBorders loParaBorders = new DocumentFormat.OpenXml.Wordprocessing.ParagraphBorders();
                // Border Size is in eighths of a point, so 12 gives a 1.5 pt line; Space is the
                // gap in points between text and border.
                DocumentFormat.OpenXml.Wordprocessing.BottomBorder loBorderBottom = new DocumentFormat.OpenXml.Wordprocessing.BottomBorder() { Val = DocumentFormat.OpenXml.Wordprocessing.BorderValues.Single, Color = "black", Size = 12, Space = 1 };
                
                loParaBorders.Append(loBorderBottom);

                loPara.Append(loParaBorders);
                loParagraph.Append(loPara);
            }


            loReturn.Add(loParagraph);
            Elements.Element._ParagraphContainerRunLevel--;
            return loReturn;
        }

        /// <summary>
        /// Read only by the Gnostice branch of GetDOCX; the border branch always draws black.
        /// </summary>
        private Color LineColor;
        public HorizontalLineBlock(Color poColor, Document.Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {
            this.LineColor = poColor;
        }
    }
}
