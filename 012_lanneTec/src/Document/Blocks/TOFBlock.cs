/*
 * Places a table-of-figures marker for one caption label. HTML and plain text show a #TOF:label#
 * placeholder. DOCX output is a TOC field limited to captions with that label, wrapped in a
 * block-level content control. The field shows fixed placeholder text as its result until Word
 * updates it.
 */
using lanneTec.Document.Generators;
using System;
using System.Collections.Generic;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using Attribute = lanneTec.Document.Generators.Attributes.Attribute;

namespace lanneTec.Document.Blocks
{
    public sealed class TOFBlock : Block
    {
        private string _TypeName;

        public TOFBlock(string psTypeName, Attribute[] poAttributes = null) : base(poAttributes)
        {
            _TypeName = psTypeName;
        }

        public string TypeName
        {
            get
            {
                return _TypeName;
            }
            set
            {
                _TypeName = value;
            }
        }

        public override string GetHTML()
        {
            // The div takes the HTMLStyle class name, which is empty when the block has no
            // HTMLStyle attribute.
            return "\n<div class=\"" + GetHTMLAttributeStyleName() + "\">#TOF:" + _TypeName + "#</div>";

        }

        public override string GetPlainText()
        {
            return "\n" + "#TOF:" + _TypeName + "#";
        }

        /// <summary>
        /// Assembles the field as a run with the begin char, field code and separate char, then a
        /// hyperlink run as the displayed result, then a run with the end char; Word replaces the
        /// result part when the field is updated.
        /// </summary>
        public SdtBlock GetDOCXTOF()
        {
            // In the field code TOC \h \z \c "label", \c collects captions of that sequence name,
            // \h makes entries hyperlinks and \z hides page numbers in Web layout; Space is
            // preserved so the surrounding spaces are kept.
            Run loRun = new Run(
                new OpenXmlElement[]
                {
                    new FieldChar() { FieldCharType = FieldCharValues.Begin },
                    new FieldCode(" TOC \\h \\z \\c \"" + _TypeName + "\" ") { Space = SpaceProcessingModeValues.Preserve },
                    new FieldChar() { FieldCharType = FieldCharValues.Separate }
                });

            Hyperlink loHyperlink = new Hyperlink() { History = true, Anchor = "_Toc491159919" };

            Run loTempRun = new Run(

            new OpenXmlElement[]
            {
                new RunProperties( new OpenXmlElement[] { new RunStyle() { Val = "Hyperlink"}, new NoProof()}),
                new Text("Bitte aktualisieren...")
            });

            loHyperlink.Append(loTempRun);

            Run loEndRun = new Run(

            new OpenXmlElement[]
            {
                new FieldChar() { FieldCharType = FieldCharValues.End }
            });

            Paragraph loParagraph = new Paragraph();
            DOCXGenerator.AddParagraphStyle(loParagraph, GetDOCXAttributeStyleName());

            loParagraph.Append(new OpenXmlElement[] { loRun, loHyperlink, loEndRun } );

            SdtContentBlock loContents = new SdtContentBlock(new OpenXmlElement[] { loParagraph } );
            SdtBlock loTOF = new SdtBlock(new OpenXmlElement[] {  loContents});

            return loTOF;
        }

        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            return new List<OpenXmlElement>() { GetDOCXTOF() };
        }

    }
}
