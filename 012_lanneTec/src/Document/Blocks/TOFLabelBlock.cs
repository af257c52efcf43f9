/*
 * Holds a caption for a table of figures, and each instance gets its own GUID as identifier. HTML
 * emits a div carrying that id, and GetHTMLTOFRefEntry builds a link that jumps to it. Plain text
 * outputs nothing for the label. DOCX emits a paragraph that starts with a SEQ field counting
 * captions per TypeName and ends with the caption text, styled and justified through
 * DOCXGenerator.
 */
using System.Collections.Generic;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using lanneTec.Document.Elements;
using lanneTec.Document.Generators;
using lanneTec.Document.Generators.Attributes;
using static lanneTec.Document.Generators.DOCXGenerator;
using System;

namespace lanneTec.Document.Blocks
{
	public sealed class TOFLabelBlock : Block
    {
        /// <summary>
        /// A fresh GUID per instance keeps the HTML anchor unique, and TOFId exposes it read-only.
        /// </summary>
        private string _TOFId = Guid.NewGuid().ToString();

        public string TOFId
        {
            get { return _TOFId; }
        }

        private string _TypeName;

        public string TypeName
        {
            get { return _TypeName; }
            set { _TypeName = value;}
        }

        private string _Text;
        
        public string Text
        {
            get { return _Text; }
            set { _Text = value;}
        }

        private JustificationTypes _Justification;

        public JustificationTypes Justification
        {
            get { return _Justification; }
            set { _Justification = value; }
        }
        internal string GetHTMLTOFRefEntry()
        {
            // Produces a link whose href is "#" plus the id, pointing at the div written by
            // GetHTML, with the caption as link text.
            return @"<a href=""#" + _TOFId + @""">" + _Text + "</br></a>";
        }
        public override string GetHTML()
        {
            // Indentation comes from _StructureContainerRunLevel rather than the syntax tab level,
            // and no counter is changed.
            return "\n" + GetSyntaxTabString(Elements.Element._StructureContainerRunLevel) + "<div id=\"" + _TOFId + "\">" + _Text + "</div>";
        }
        public override string GetPlainText()
        {
            // Captions are left out of plain-text output entirely.
            return "";
        }
        public TOFLabelBlock(string psText, string psTypeName, Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {
            
            _Text = psText;
            _TypeName = psTypeName;
        }
        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            List<OpenXmlElement> loReturn = new List<OpenXmlElement>();

            // The SEQ field numbers captions per TypeName, so captions with the same TypeName
            // share one counter. The cached result is left empty and Word fills in the number
            // when fields are updated; the caption text follows the field in its own run.
            var loSimpField = new SimpleField() { Instruction = " SEQ " + _TypeName + " \\* ARABIC " };
            loSimpField.Append(new OpenXmlElement[]{
                   new Run(
                     new RunProperties(
                       new NoProof()
                     ),
                     new Text("")
                   )
                 });

            // The field comes first and the text follows in its own run; Space = Preserve keeps
            // the leading space, so after a field update TypeName "Figure" with text "Overview"
            // reads "1 Overview".
            var loReturnParagraph = new DocumentFormat.OpenXml.Wordprocessing.Paragraph(
               loSimpField,
               new Run(
                 new Text(" " + _Text) { Space = SpaceProcessingModeValues.Preserve }
               )
             );

            // Style and justification are added after the content is built, through the same
            // helper ParagraphBlock uses.
            DOCXGenerator.AddParagraphStyle(loReturnParagraph, this.GetDOCXAttributeStyleName(), Justification);

            loReturn.Add(loReturnParagraph);
            return loReturn;
        }
    }
}
