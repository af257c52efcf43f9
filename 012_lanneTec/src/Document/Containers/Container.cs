/*
 * Collects table-of-contents and table-of-figures HTML by walking this container's children
 * recursively, descending into nested containers and reading entries from heading and label blocks
 * in document order. GetHTMLTOCRefEntries returns the concatenated heading entries.
 * GetHTMLTOFRefClasses adds label entries into a list the caller supplies, grouped by label type
 * name. The HTML renderer calls both after the page has been written.
 */
#region "Using namespace"

using System;
using System.Collections.Generic;
using lanneTec.Document.Blocks;
using lanneTec.Document.Elements;
using lanneTec.Document.Generators.Attributes;

#endregion

namespace lanneTec.Document.Containers
{
    /// <summary>
    /// Base class for containers which is a logical portion of a document's structure whose
    /// contents are composed of blocks and containers.
    /// </summary>
    public abstract class Container : StyleableElement
    {

        /// <summary>
        /// One group per label type name, where HTML accumulates the entries of every label sharing
        /// that name.
        /// </summary>
        internal class TOFTypeTags 
        { 
            public string TypeName = "";  
            public string HTML = ""; 
        }

        internal class TOCTags { public string HTML = ""; }

        internal TOCTags GetHTMLTOCRefEntries()
        {
            TOCTags oTOCTags = new TOCTags();

            foreach (Element oElement in this._Elements)
            {
                if (oElement is Container)
                {
                    oTOCTags.HTML += ((Container)oElement).GetHTMLTOCRefEntries().HTML;
                }
                else if (oElement is TOCHeadingBlock)
                {
                    oTOCTags.HTML += ((TOCHeadingBlock)oElement).GetHTMLTOCRefEntry();
                }

            }
            return oTOCTags;
        }

        /// <summary>
        /// The list is shared across recursive calls and across containers, so groups keep their
        /// order of first appearance over the whole document.
        /// </summary>
        internal void GetHTMLTOFRefClasses( List<TOFTypeTags> roTOFClasses) 
        {
            foreach (Element oElement in this._Elements)
            {
                if (oElement is Container)
                {
                    ((Container)oElement).GetHTMLTOFRefClasses(roTOFClasses);
                }
                else if (oElement is TOFLabelBlock)
                {
                    TOFLabelBlock oTOFLabel = (TOFLabelBlock)oElement;
                    // Linear search: when no group matches, iClassPos ends equal to Count. For
                    // example, with "Figure" and "Table" present and label "Chart", iClassPos
                    // becomes 2, which is greater than 1, so a new group is appended at index 2.
                    // Null and "" are matched as the same name.
                    int iClassPos = 0;
                    foreach (TOFTypeTags oTOFTags in roTOFClasses)
                    {
                        if ((oTOFTags.TypeName ?? "") == (oTOFLabel.TypeName ?? ""))
                        {
                            break;
                        }
                        iClassPos++;
                    }
                    if (iClassPos > roTOFClasses.Count - 1)
                    {
                        roTOFClasses.Add(new TOFTypeTags() { TypeName = oTOFLabel.TypeName });
                    }
                    roTOFClasses[iClassPos].HTML += ((TOFLabelBlock)oElement).GetHTMLTOFRefEntry();
                }
            }
         }

        /// <summary>
        /// Child blocks and containers, in the order the exports visit them.
        /// </summary>
        protected List<Element> _Elements = new List<Element>();

        #region "Constructors"

        public Container(lanneTec.Document.Generators.Attributes.Attribute[]? poAttributes = null) : base(poAttributes)
        {
            
        }

        #endregion
    }
}
