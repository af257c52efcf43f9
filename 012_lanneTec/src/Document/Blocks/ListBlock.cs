/*
 * Holds list items and renders them as an HTML <ul>, as plain text, or as a flat run of DOCX
 * paragraphs. Each render raises the shared _ListRunLevel while the children render. Nested items
 * can therefore tell their depth, and ParagraphBlock turns that depth into a DOCX list indent.
 * AddItem and AddItems make this list the parent of each item, which ParagraphBlock relies on to
 * find the list style through its parent's parent.
 */
using System;
using System.Collections.Generic;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using lanneTec.Document.Generators.Attributes;

namespace lanneTec.Document.Blocks
{
	public sealed class ListBlock : Block
    {
        public void AddItem(ListItemBlock poListItem)
        {
            // The parent link is needed later: a paragraph in this item reaches this list via
            // _Parent._Parent to read its style name.
            _Elements.Add(poListItem);
            poListItem._Parent = this;
        }
        public void AddItems(ListItemBlock[] poListItems)
        {
            // The whole array is appended first, then parents are set; a null array throws before
            // anything changes.
            _Elements.AddRange(poListItems);

            foreach (ListItemBlock loItem in poListItems)
            {
                loItem._Parent = this;
            }
        }
        public override string GetHTML()
        {
            int lastSyntaxTabsCount = lanneTec.Document.Elements.Element._SyntaxTabRunLevel;
            Elements.Element._SyntaxTabRunLevel++;
            Elements.Element._ListRunLevel++;
            string lsContent = "";
            foreach (lanneTec.Document.Elements.Element loElement in _Elements)
            {
                lsContent = lsContent + loElement.GetHTML();
            }
            // The <ul> tags use the caller's indentation, while children render one level deeper
            // because the tab level was raised above.
            string lsReturn = "\n" + GetSyntaxTabString(lastSyntaxTabsCount) + "<ul class=\"" + GetHTMLAttributeStyleName() + "\"" + GetHTMLTagAttributeString(" ", "") + ">" + lsContent + "\n" + GetSyntaxTabString(lastSyntaxTabsCount) + "</ul>";
            Elements.Element._SyntaxTabRunLevel--;
            Elements.Element._ListRunLevel--;
            return lsReturn;
        }
        public override string GetPlainText()
        {
            Elements.Element._ListRunLevel++;
            string lsContent = "";
            foreach (lanneTec.Document.Elements.Element loElement in _Elements)
            {
                // Every item is followed by a newline and the whole result starts with one; two
                // items "a" and "b" give "\n* a\n* b\n".
                lsContent = lsContent + loElement.GetPlainText() + "\n";
            }

            string lsReturn = "\n" + lsContent;

            Elements.Element._ListRunLevel--;
            return lsReturn;
        }

        public ListBlock(Document.Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {

        }
        public ListBlock(ListItemBlock[] poItems, Document.Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {
            this.AddItems(poItems);
        }
        /// <summary>
        /// DOCX has no list container here, so the list returns its items' paragraphs in order; the
        /// level raised here is what ParagraphBlock subtracts one from to pick the list indent
        /// level.
        /// </summary>
        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            //Keine Attribute angewendet!

            Elements.Element._ListRunLevel++;

            List<OpenXmlElement> loReturn = new List<OpenXmlElement>();

            //Paragraphs sind in einer formatierten Liste, da sie diese von den Listitems bekommen.
            foreach(lanneTec.Document.Elements.Element loItem in this._Elements)
            {
                loReturn.AddRange(loItem.GetDOCX(poDOM));
            }

            Elements.Element._ListRunLevel--;
            return loReturn;
        }


    }
}
