/*
 * A paragraph of inline elements; block elements are refused. Text parts and URI references are
 * trimmed as they are added. With AutoSpacing on, a single space is then put in front when the
 * junction with the previous text element calls for one, and LeadingSpace has the last word on the
 * start. Spacing is therefore fixed at insertion time: changing AutoSpacing or LeadingSpace later
 * does not rework elements already added. Rendering concatenates the children into plain text,
 * wraps them in <p> for HTML, or builds one DOCX paragraph whose properties depend on whether the
 * parent is a list item, a table cell or anything else.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using lanneTec.Document.Elements;
using lanneTec.Document.Generators;
using lanneTec.Document.Generators.Attributes;
using static lanneTec.Document.Generators.DOCXGenerator;
using lanneTec.Elements;
using Attribute = lanneTec.Document.Generators.Attributes.Attribute;

namespace lanneTec.Document.Blocks
{
	public sealed class ParagraphBlock : Block
    {
        private bool _Preserve = false;

        public bool Preserve
        {
            get { return _Preserve; }
            set { _Preserve = value; }
        }
        /// <summary>
        /// Read only in AddElement, so it must be set before elements are added; the array
        /// constructor always adds with it still true.
        /// </summary>
        private bool _AutoSpacing = true;

        public bool AutoSpacing
        {
            get { return _AutoSpacing; }
            set { _AutoSpacing = value; }
        }

        /// <summary>
        /// Passed to the DOCX paragraph style for container and cell paragraphs; list paragraphs do
        /// not use it.
        /// </summary>
        private JustificationTypes _Justification;

        public JustificationTypes Justification
        {
            get { return _Justification; }
            set { _Justification = value; }
        }
        
        /// <summary>
        /// Looks only at the last character of the left text and the first of the right. Since the
        /// two left-side sets share no character, the result is "right does not start with
        /// punctuation and left does not end with an opening bracket". Examples: "Hello"+"world"
        /// gives true, "Hello"+"," gives false, "("+"x" gives false, "end."+"Next" gives true. An
        /// empty left side counts as neither case.
        /// </summary>
        private bool IsAutoSpaceBeforeNeeded(string lsTextLeft, string lsTextRight)
        {
            bool lbReturn = false;

            //Leerzeichen davor < Leerzeichen an der Stelle >
            lbReturn = false;

            bool lbLeft_Punctual = false;
            bool lbLeft_Brackets = false;
            bool lbRight_Punctual = false;

            if (lsTextLeft.Length > 0)
            {
                lbLeft_Punctual = lsTextLeft[lsTextLeft.Length - 1].ToString().IndexOfAny(",.:;?!]}%£$€)".ToCharArray())>-1;
            }
            if (lsTextLeft.Length > 0)
            {
                lbLeft_Brackets = lsTextLeft[lsTextLeft.Length - 1].ToString().IndexOfAny("([{*=/§\\".ToCharArray()) > -1;
            }


            lbRight_Punctual = false;
            if (lsTextRight.Length > 0)
            {
                // The right-side set includes quotes, so text starting with " or ' is joined
                // without a space.
                lbRight_Punctual = lsTextRight[0].ToString().IndexOfAny("\"',.:;*?!|&]%£$€*/\\)_=#".ToCharArray()) > -1;
            }

            bool lbInsert = false;
            if ((lbLeft_Punctual))
            {
                if (lbRight_Punctual)
                {
                    lbInsert = false;
                }
                else
                {
                    lbInsert = true;
                }
            }
            else
            {
                if (lbRight_Punctual)
                {
                    lbInsert = false;
                }
                else
                {
                    lbInsert = true;
                }
                // Applied only when the left side is not punctual; a left character cannot be in
                // both sets, so this matches checking it in either branch.
                if (lbLeft_Brackets)
                {
                    lbInsert = false;
                }
            }
            if (lbInsert)
            {
                lbReturn = true;
            }
            return lbReturn;
        }


        public void AddElement(Elements.Element poElement)
        {
            // Blocks would nest paragraphs or lists inside a paragraph, so any Block subclass is
            // refused before the element is touched.
            if (poElement is Document.Blocks.Block) {
                throw new Exception("Block-Types können nicht in Paragraphen eingefügt werden");
            }

            if (poElement is TextPart) //Auto Spaces bei TextParts einfügen und Leading Spaces beachten
            {
                var loTextPart=(TextPart)poElement;
                if (this._AutoSpacing)
                {
                    //Alle direkt ausgegebenen (nicht inserted!) Leerzeichen entfernen, um Multiple Spaces und HTML/CSS Quirks zu vermeiden
                    loTextPart.Text = loTextPart.Text.Trim();

                    // Auto spacing only looks at a preceding TextPart or URIReference; after any
                    // other element, or as the first element, no space is inserted.
                    if (this._Elements.Count > 0 && ((this._Elements[this._Elements.Count-1] is TextPart ) | (this._Elements[this._Elements.Count - 1] is URIReference)))
                    {
                        //Leerzeichen automatisch einfügen, zwischen Textteilen.
                        string lsLeftText="";
                        if (this._Elements[this._Elements.Count - 1] is TextPart)
                        {
                            // The left text may already start with an inserted space, but only its
                            // last character matters.
                            lsLeftText = ((TextPart)this._Elements[this._Elements.Count - 1]).Text;
                        }
                        else if (this._Elements[this._Elements.Count - 1] is URIReference)
                        {
                            lsLeftText = ((URIReference)this._Elements[this._Elements.Count - 1]).Text;
                        }
                        string lsRightText = loTextPart.Text;
                        if (IsAutoSpaceBeforeNeeded(lsLeftText, lsRightText))
                        {
                            loTextPart.Text = " " + loTextPart.Text;
                        }
                    }

                }
                
                //Leading Spaces
                if (loTextPart.LeadingSpace==TextPart.LeadingSpaceTypes.Always)
                {
                    loTextPart.Text = " " + loTextPart.Text.TrimStart();
                }
                else if (loTextPart.LeadingSpace == TextPart.LeadingSpaceTypes.Never)
                {
                    loTextPart.Text = loTextPart.Text.TrimStart();
                }

                _Elements.Add(loTextPart);
                
            }
            else if (poElement is URIReference) //Auto Spaces bei URIReferenzen einfügen und Leading Spaces beachten
            {
                var loReference = (URIReference)poElement;
                if (this._AutoSpacing)
                {
                    //Alle direkt ausgegebenen (nicht inserted!) Leerzeichen entfernen, um Multiple Spaces und HTML/CSS Quirks zu vermeiden
                    loReference.Text = loReference.Text.Trim();

                    if (this._Elements.Count > 0 && ((this._Elements[this._Elements.Count - 1] is TextPart) | (this._Elements[this._Elements.Count - 1] is URIReference)))
                    {
                        //Leerzeichen automatisch einfügen, zwischen Textteilen.
                        string lsLeftText = "";
                        if (this._Elements[this._Elements.Count - 1] is TextPart)
                        {
                            lsLeftText = ((TextPart)this._Elements[this._Elements.Count - 1]).Text;
                        }
                        else if (this._Elements[this._Elements.Count - 1] is URIReference)
                        {
                            lsLeftText = ((URIReference)this._Elements[this._Elements.Count - 1]).Text;
                        }
                        string lsRightText = loReference.Text;
                        if (IsAutoSpaceBeforeNeeded(lsLeftText, lsRightText))
                        {
                            loReference.Text = " " + loReference.Text;
                        }
                    }

                }

                //Leading Spaces
                if (loReference.LeadingSpace == TextPart.LeadingSpaceTypes.Always)
                {
                    loReference.Text = " " + loReference.Text.TrimStart();
                }
                else if (loReference.LeadingSpace == TextPart.LeadingSpaceTypes.Never)
                {
                    loReference.Text = loReference.Text.TrimStart();
                }

                // Adds the same object that was adjusted through loReference.
                _Elements.Add(poElement);
                
            }
            else //Alle anderen Elements beachten weder Auto Spaces noch Leading Space
            {
                _Elements.Add(poElement);
            }

            // Every kind of child gets this paragraph as parent, including those that skip
            // spacing.
            poElement._Parent = this;
        }

        /// <summary>
        /// Each element goes through AddElement in order, so each one's spacing depends on the one
        /// added just before it; a null array throws.
        /// </summary>
        public void AddElements(Elements.Element[] poElements)
        {
            foreach (Elements.Element loElement in poElements)
            {
                this.AddElement(loElement);
            }
        }

        public override string GetPlainText()
        {
            string lsContent = null;

            // Raised for plain text too, but not checked here; only the DOCX path refuses nesting.
            Elements.Element._ParagraphContainerRunLevel++;

            lsContent = "";
            foreach (Elements.Element loElement in _Elements)
            {
                lsContent = lsContent + loElement.GetPlainText();
            }


            Elements.Element._ParagraphContainerRunLevel--;
            return lsContent;
        }
        public override string GetHTML()
        {
            string lsContent = "";
            int lastSyntaxTabsCount = Elements.Element._SyntaxTabRunLevel;
            Elements.Element._SyntaxTabRunLevel++;
            // HTML raises the counter without checking it, so nested rendering is not refused here
            // as it is in GetDOCX.
            Elements.Element._ParagraphContainerRunLevel++;
            foreach (Elements.Element loElement in _Elements)
            {
                lsContent = lsContent + loElement.GetHTML();
            }
            string lsReturn = "\n" + GetSyntaxTabString(lastSyntaxTabsCount) + "<p class=\"" + GetHTMLAttributeStyleName() + "\"" + GetHTMLTagAttributeString(" ", "") + ">" + lsContent + "\n" + GetSyntaxTabString(lastSyntaxTabsCount) + "</p>";
            Elements.Element._SyntaxTabRunLevel--;
            Elements.Element._ParagraphContainerRunLevel--;
            return lsReturn;
        }


        private DocumentFormat.OpenXml.Wordprocessing.Paragraph GetContainerParagraph(DOM poDOM)
        {
            DocumentFormat.OpenXml.Wordprocessing.Paragraph loReturn = new DocumentFormat.OpenXml.Wordprocessing.Paragraph();
            // Applies this block's style name and its justification to the paragraph properties.
            DOCXGenerator.AddParagraphStyle(loReturn, this.GetDOCXAttributeStyleName(), this._Justification);

            return loReturn;
        }
        private DocumentFormat.OpenXml.Wordprocessing.Paragraph GetListParagraph()
        {
            DocumentFormat.OpenXml.Wordprocessing.Paragraph loReturn = new DocumentFormat.OpenXml.Wordprocessing.Paragraph();

            // Assumes the parent is a list item whose parent is a ListBlock. _ListRunLevel has
            // been raised once by each enclosing list, so a paragraph in a top-level list starting
            // from zero gets level 0 and one in a sub-list gets level 1.
            DOCXGenerator.AddParagraphListStyle(loReturn, ((ListBlock)_Parent._Parent).GetDOCXAttributeStyleName(), Elements.Element._ListRunLevel - 1); //Die Parents sind erst die ListItems, dann diese ListBlock

            return loReturn;
        }
        private DocumentFormat.OpenXml.Wordprocessing.Paragraph GetCellParagraph(DOM poDOM)
        {
            return GetContainerParagraph(poDOM); //Aktuell das gleiche wie GetContainer
        }

        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            //Keine Attribute angewendet!

            List<OpenXmlElement> loReturn = new List<OpenXmlElement>();
            // Throws when another paragraph-type render is already under way, because DOCX
            // paragraphs cannot contain paragraphs.
            if (Elements.Element._ParagraphContainerRunLevel > 0)
            {
                throw new Exception("Kaskadierende Paragraphen sind in DOCX nicht erlaubt!");
            }
            Elements.Element._ParagraphContainerRunLevel++;
            DocumentFormat.OpenXml.Wordprocessing.Paragraph loParagraph;

            // The parent picks the formatting: list numbering for list items, the container style
            // for table cells, and the container style with justification for anything else.
            if (this._Parent is ListItemBlock)
            {
                loParagraph = GetListParagraph();
            }
            else if (this._Parent is TableCellBlock)
            {
                loParagraph = GetCellParagraph(poDOM);
            }
            else
            {
                loParagraph = GetContainerParagraph(poDOM);
            }

            foreach (Elements.Element loElement in this._Elements)
            {
                var loChildElementsOpenXML = loElement.GetDOCX(poDOM);
                // Each child returns its own OpenXml elements, which become direct children of
                // this paragraph.
                loParagraph.Append(loChildElementsOpenXML);
            }

            loReturn.Add(loParagraph);
            Elements.Element._ParagraphContainerRunLevel--;
            return loReturn;
        }

        
        public ParagraphBlock(Document.Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {           
        }
        public ParagraphBlock(Document.Elements.Element[] poElements, Document.Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {
            // Elements go through AddElement here, so the trimming and auto spacing described
            // there apply with AutoSpacing at its default of true.
            this.AddElements(poElements);            
        }
    }
}
