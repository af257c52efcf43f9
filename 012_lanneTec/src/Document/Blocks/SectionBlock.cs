/*
 * Turns a section marker into a DOCX section break. GetDOCX emits one empty paragraph whose
 * properties carry a page size and margins taken from DOCXGenerator's template values. It also
 * stores the new page geometry in DOCXGenerator's current-calculation fields, where later elements
 * can read it. HTML and plain text output are empty, and the block refuses child elements. The
 * static paragraph nesting level shared through Element must be zero when GetDOCX runs.
 */
using System;
using lanneTec.Document.Generators;
using System.Collections.Generic;
using DocumentFormat.OpenXml.Wordprocessing;
using lanneTec.Document.Elements;
using Attribute = lanneTec.Document.Generators.Attributes.Attribute;
using lanneTec.Document.Renderers;
using DocumentFormat.OpenXml;

namespace lanneTec.Document.Blocks
{
    public sealed class SectionBlock : Block
    {

        /// <summary>
        /// Selects the branch in GetDOCX; values other than SamePortrait and NextLandscape produce
        /// an empty list and leave the current-calculation geometry unchanged.
        /// </summary>
        private DOCXGenerator.SectionTypes _SectionType;

        public DOCXGenerator.SectionTypes SectionType
        {
            get
            {
                return _SectionType;
            }
            set
            {
                _SectionType = value;
            }
        }

        /// <summary>
        /// Always throws, so a section never holds children.
        /// </summary>
        public void AddElement(Element poElement)
        {
            throw new Exception("An Sectionen können keine Elemente angehängt werden");
        }

        /// <summary>
        /// Throws on the first element of any non-empty array; an empty array passes, and a null
        /// array fails in the foreach.
        /// </summary>
        public void AddElements(Element[] poElements)
        {
            foreach (Element loElement in poElements)
            {
                AddElement(loElement);
            }
        }

        public override string GetPlainText()
        {
            return "";
        }

        public override string GetHTML()
        {
            return "";
        }

        private PageSize GetPortraitPageSize()
        {
            return new PageSize() { Width = DOCXGenerator.TemplatePageSize.Width, Height = DOCXGenerator.TemplatePageSize.Height, Orient = PageOrientationValues.Portrait };
        }
        
        /// <summary>
        /// Swaps the template dimensions, so a template of width W and height H yields a landscape
        /// page of width H and height W.
        /// </summary>
        private PageSize GetLandscapePageSize()
        {
            return new PageSize() { Width = DOCXGenerator.TemplatePageSize.Height, Height = DOCXGenerator.TemplatePageSize.Width, Orient = PageOrientationValues.Landscape };
        }
        
        private PageMargin GetPortraitMargins()
        {
            return new PageMargin() { Top = DOCXGenerator.TemplateMargin.Top, Right = DOCXGenerator.TemplateMargin.Right, Bottom = DOCXGenerator.TemplateMargin.Bottom, Left = DOCXGenerator.TemplateMargin.Left}; 
        }
        
        /// <summary>
        /// Keeps the template's left and right margins but fixes top and bottom at 720 instead of
        /// using the template values.
        /// </summary>
        private PageMargin GetLandscapeMargins()
        {
            return new PageMargin() { Top = 720, Right = DOCXGenerator.TemplateMargin.Right, Bottom = 720, Left = DOCXGenerator.TemplateMargin.Left}; 
        }

        /// <summary>
        /// Builds an empty styled paragraph whose SectionProperties hold the landscape size and
        /// margins; in WordprocessingML a paragraph carrying section properties ends a section and
        /// describes the section it ends.
        /// </summary>
        private OpenXmlElement GetLandscapeParagraph(DOM poDOM)
        {

            Paragraph loParagraph = new Paragraph();

            DOCXGenerator.AddParagraphStyle(loParagraph, GetDOCXAttributeStyleName());

            SectionProperties lsSectionProperties = new SectionProperties();

            lsSectionProperties.Append(GetLandscapePageSize());
            lsSectionProperties.Append(GetLandscapeMargins());

            loParagraph.ParagraphProperties.Append(lsSectionProperties);

            return loParagraph;
        }

        private OpenXmlElement GetPortraitParagraph(DOM poDOM)
        {

            Paragraph loParagraph = new Paragraph();

            DOCXGenerator.AddParagraphStyle(loParagraph, GetDOCXAttributeStyleName());

            SectionProperties lsSectionProperties = new SectionProperties();

            lsSectionProperties.Append(GetPortraitPageSize());
            lsSectionProperties.Append(GetPortraitMargins());

            loParagraph.ParagraphProperties.Append(lsSectionProperties);

            return loParagraph;
        }

        /// <summary>
        /// Builds a paragraph holding a page-break run followed by a bookmark pair named _GoBack;
        /// on each call a fresh GUID id ties the start to the end.
        /// </summary>
        public OpenXmlElement GetPageBreakParagraph(DOM poDOM)
        {
            
            List<OpenXmlElement> laElems = new List<OpenXmlElement>();

            Run loRun = new Run(new Break() { Type = BreakValues.Page });

            string lsBookmarkId = System.Guid.NewGuid().ToString();
            BookmarkStart loBookmarkStart = new BookmarkStart() { Name = "_GoBack", Id = lsBookmarkId };
            BookmarkEnd loBookmarkEnd = new BookmarkEnd() { Id = lsBookmarkId };

            laElems.Add(loRun);
            laElems.Add(loBookmarkStart);
            laElems.Add(loBookmarkEnd);

            Paragraph loPageBreakParagraph = new Paragraph();

            loPageBreakParagraph.Append(laElems);

            return loPageBreakParagraph;
        }

        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            List<OpenXmlElement> laResult = new List<OpenXmlElement>();

            // A section break has to sit at top level; a positive paragraph nesting level means
            // this block is being rendered inside another paragraph, and that case is rejected
            // here.
            if (Element._ParagraphContainerRunLevel > 0)
            {
                throw new Exception("Kaskadierende Paragraphen sind in DOCX nicht erlaubt!");
            }

            // For a Word target the emitted paragraph carries the opposite orientation to the
            // requested one, since it closes the preceding section; other targets get the
            // requested orientation. In both cases the current-calculation geometry is set to the
            // requested orientation.
            if (_SectionType == DOCXGenerator.SectionTypes.SamePortrait)
            {
                if (poDOM.TargetRenerer is WordRenderer)
                {
                    laResult.Add(GetLandscapeParagraph(poDOM));
                } else
                {
                    laResult.Add(GetPortraitParagraph(poDOM));
                }
                

                // Later elements read these shared fields to size their content against the
                // portrait page.
                DOCXGenerator.CurrentCalcPageSize = GetPortraitPageSize();
                DOCXGenerator.CurrentCalcMargin = GetPortraitMargins();

            } else if (_SectionType == DOCXGenerator.SectionTypes.NextLandscape)
            {
                if (poDOM.TargetRenerer is WordRenderer)
                {
                    laResult.Add(GetPortraitParagraph(poDOM));
                } else
                {
                    laResult.Add(GetLandscapeParagraph(poDOM));
                }

                
                DOCXGenerator.CurrentCalcPageSize = GetLandscapePageSize();
                DOCXGenerator.CurrentCalcMargin = GetLandscapeMargins();
            }

            return laResult;
        }

                    

        public SectionBlock(Attribute[] poAttributes = null) : base(poAttributes)
        {
        }

        /// <summary>
        /// Succeeds only with an empty array, because AddElements throws for any element.
        /// </summary>
        public SectionBlock (Element[] poElements, Attribute[] poAttributes = null): base(poAttributes)
        {
            AddElements(poElements);
        }
    }
}
