/*
 * Marks where a table of contents belongs. HTML and plain text output only a literal #TOC# marker.
 * DOCX output is a content-control block holding a Word TOC field whose cached result is one
 * placeholder hyperlink. Word builds the real table when the document's fields are updated. None
 * of the shared run-level counters are read or changed.
 */
using System;
using System.Collections.Generic;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using lanneTec.Document.Elements;
using lanneTec.Document.Generators.Attributes;

namespace lanneTec.Document.Blocks
{
	public sealed class TOCBlock : Block
    {
        public override string GetHTML()
        {
            // Unlike the other blocks, no indentation string is added; the div carries only the
            // style class and the marker.
            return "\n" + "<div class=\"" + GetHTMLAttributeStyleName() + "\">#TOC#</div>";
        }

        public override string GetPlainText()
        {
            // The plain-text form is a leading newline and the same marker.
            return "\n" + "#TOC#";
        }


        public TOCBlock(Document.Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {

        }
        public DocumentFormat.OpenXml.Wordprocessing.SdtBlock GetDOCXTOC_Heading()
        {
            var toc = new DocumentFormat.OpenXml.Wordprocessing.SdtBlock(
              new DocumentFormat.OpenXml.Wordprocessing.SdtContentBlock(
                new DocumentFormat.OpenXml.Wordprocessing.Paragraph(
                  new DocumentFormat.OpenXml.Wordprocessing.ParagraphProperties(
                    new DocumentFormat.OpenXml.Wordprocessing.ParagraphStyleId() { Val = this.GetDOCXAttributeStyleName() }
                  ),
                  new DocumentFormat.OpenXml.Wordprocessing.Run(
                    new DocumentFormat.OpenXml.Wordprocessing.FieldChar() { FieldCharType = DocumentFormat.OpenXml.Wordprocessing.FieldCharValues.Begin },
                    new DocumentFormat.OpenXml.Wordprocessing.FieldCode(@" TOC \o ""1-3"" \h \z \u ") { Space = SpaceProcessingModeValues.Preserve },
                    new DocumentFormat.OpenXml.Wordprocessing.FieldChar() { FieldCharType = DocumentFormat.OpenXml.Wordprocessing.FieldCharValues.Separate }
                  ),
                  new DocumentFormat.OpenXml.Wordprocessing.Hyperlink(
                    new DocumentFormat.OpenXml.Wordprocessing.Run(
                      new DocumentFormat.OpenXml.Wordprocessing.RunProperties(
                        new DocumentFormat.OpenXml.Wordprocessing.RunStyle() { Val = "Hyperlink" },
                        new DocumentFormat.OpenXml.Wordprocessing.NoProof()
                      ),
                      new DocumentFormat.OpenXml.Wordprocessing.Text("Bitte aktualisieren…")
                    )
                  ) { History = true, Anchor = "_Toc490822005" },
                  new DocumentFormat.OpenXml.Wordprocessing.Run(
                    new DocumentFormat.OpenXml.Wordprocessing.FieldChar() { FieldCharType = DocumentFormat.OpenXml.Wordprocessing.FieldCharValues.End }
                  )
                )
              )
            );

            return toc;
        }


        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            //Keine Attribute angewendet!

            List<OpenXmlElement> loReturn = new List<OpenXmlElement>();

            // Always a single element, whatever the block's position in the document.
            loReturn.Add(GetDOCXTOC_Heading());
            return loReturn;
        }

    }
}
