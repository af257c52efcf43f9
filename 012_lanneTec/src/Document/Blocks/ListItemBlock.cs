/*
 * Represents one list entry that holds paragraphs and nested lists. Adding a child makes this item
 * its parent. ParagraphBlock checks for that parent to produce list-formatted DOCX paragraphs.
 * HTML wraps the children in an <li>, plain text puts a single "* " marker before their combined
 * text, and DOCX returns the children's elements flat, leaving depth tracking to ListBlock.
 */
using System;
using System.Collections.Generic;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using lanneTec.Document.Generators.Attributes;

namespace lanneTec.Document.Blocks
{
	public sealed class ListItemBlock : Block
    {
        public void AddParagraph(ParagraphBlock poParagraph)
        {
            _Elements.Add(poParagraph);
            poParagraph._Parent = this;
        }
        public void AddParagraphs(ParagraphBlock[] poParagraphs)
        {
            _Elements.AddRange(poParagraphs);

            foreach (ParagraphBlock loPara in poParagraphs)
            {
                loPara._Parent = this;
            }
        }
        /// <summary>
        /// A nested list's paragraphs resolve _Parent._Parent to that sub-list, and its own GetDOCX
        /// raises the list level, so they get a deeper indent.
        /// </summary>
        public void AddSubList(ListBlock poList)
        {
            _Elements.Add(poList);
            poList._Parent = this;
        }
        public override string GetHTML()
        {
            int lastSyntaxTabsCount = lanneTec.Document.Elements.Element._SyntaxTabRunLevel;
            Elements.Element._SyntaxTabRunLevel++;
            string lsContent;
            // Stays empty, so unlike ListBlock the <li> carries only the class attribute.
            string lsHTMLTagAttribs="";
            lsContent = "";
            foreach (lanneTec.Document.Elements.Element loElement in _Elements)
            {
                lsContent = lsContent + loElement.GetHTML();
            }
            
            string lsReturn = "\n" + GetSyntaxTabString(lastSyntaxTabsCount) + "<li class=\"" + GetHTMLAttributeStyleName() + "\"" + lsHTMLTagAttribs + ">" + lsContent + "\n" + GetSyntaxTabString(lastSyntaxTabsCount) + "</li>";
            Elements.Element._SyntaxTabRunLevel--;
            return lsReturn;
        }
        public override string GetPlainText()
        {
            string lsReturn = "";
            foreach (lanneTec.Document.Elements.Element loElement in _Elements)
            {
                // Each element's text is appended; the item gets a single "* " marker in front.
                lsReturn = lsReturn + loElement.GetPlainText();
            }

            // An empty item yields an empty string with no marker. A nested list's text starts
            // with "\n", so paragraph "a" followed by a sub-list with "b" gives "* a\n* b\n", with
            // no extra indent.
            return _Elements.Count > 0 ? "* " + lsReturn : lsReturn;
        }
        public ListItemBlock(Document.Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {
        }
        public ListItemBlock(ParagraphBlock[] poParagraphs, Document.Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {
            this.AddParagraphs(poParagraphs);
        }

        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            //Keine Attribute angewendet!

            List<OpenXmlElement> loReturn = new List<OpenXmlElement>();

            foreach(lanneTec.Document.Elements.Element loElement in this._Elements)
            {
                // No level counter is changed here; depth in DOCX comes only from ListBlock.
                loReturn.AddRange(loElement.GetDOCX(poDOM));
            }

            return loReturn;
        }

    }
}
