using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using lanneTec.Document.DOCXStyles;
using lanneTec.Document.Elements;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace lanneTec.Document.Generators
{
    /// <summary>
    /// Writes a DOM as a Word document built on a .dotx template. The package being written and
    /// the page and table state are static, so the elements reach them while they render; one
    /// document is written at a time.
    /// </summary>
    public sealed class DOCXGenerator : Generator
    {
        /// <summary>
        /// Paragraph and cell alignment; General (the default) writes no alignment, so the style's
        /// own alignment applies.
        /// </summary>
        public enum JustificationTypes
        {
            General,
            Left,
            Center,
            Right,
            Both,
            Distribute
        }

        public enum VerticalAlignmentTypes
        {
            Top,
            Middle,
            Bottom
        }

        /// <summary>
        /// Page layout of the section that follows a section block.
        /// </summary>
        public enum SectionTypes
        {
            SamePortrait,
            NextLandscape
        }

        /// <summary>
        /// The package being written; set by CreateAsFile while the elements render.
        /// </summary>
        public static WordprocessingDocument DOCXProcessor;

        /// <summary>
        /// Number of footnotes the template already holds (separators); footnote numbers shown in
        /// the text are counted from there.
        /// </summary>
        public static int FootnotesOffsetWorkaround;

        // Page size and margins of the template's last section, and those of the section being
        // rendered now (section blocks change them).
        public static W.PageSize TemplatePageSize;
        public static W.PageMargin TemplateMargin;
        public static W.PageSize CurrentCalcPageSize;
        public static W.PageMargin CurrentCalcMargin;

        // Width and column sizes of the table being rendered now, in percent.
        public static int CurrentCalcTablePercent = 100;
        public static List<double> CurrectColumnSizePercentDefinitions = new List<double>();

        /// <summary>
        /// Width between the left and right margins of the current section, in twentieths of a
        /// point.
        /// </summary>
        public static int CurrentPrintableWidthDXA()
        {
            return (int)(CurrentCalcPageSize.Width.Value - CurrentCalcMargin.Left.Value - CurrentCalcMargin.Right.Value);
        }

        /// <summary>
        /// Maps a style name to its id through the styles read from the template; a name that is
        /// already an id, or that the template lacks, is used as it is.
        /// </summary>
        private static string GetStyleID(string psStyleName)
        {
            if (DOM.WordStyleInfos != null)
            {
                foreach (BaseDOCXStyleItem loStyle in DOM.WordStyleInfos)
                {
                    if (loStyle.ID == psStyleName)
                    {
                        return loStyle.ID;
                    }
                }
                foreach (BaseDOCXStyleItem loStyle in DOM.WordStyleInfos)
                {
                    if (string.Equals(loStyle.Name, psStyleName, StringComparison.OrdinalIgnoreCase))
                    {
                        return loStyle.ID;
                    }
                }
            }
            return psStyleName;
        }

        /// <summary>
        /// Returns the paragraph's properties, creating them when missing.
        /// </summary>
        private static W.ParagraphProperties GetParagraphProperties(W.Paragraph poParagraph)
        {
            if (poParagraph.ParagraphProperties == null)
            {
                poParagraph.ParagraphProperties = new W.ParagraphProperties();
            }
            return poParagraph.ParagraphProperties;
        }

        /// <summary>
        /// Gives the paragraph its style and alignment. The paragraph properties are always
        /// created, since section blocks add to them afterwards.
        /// </summary>
        public static void AddParagraphStyle(W.Paragraph poParagraph, string psStyleName, JustificationTypes peJustification = JustificationTypes.General)
        {
            W.ParagraphProperties loProperties = GetParagraphProperties(poParagraph);

            if (!string.IsNullOrEmpty(psStyleName))
            {
                loProperties.ParagraphStyleId = new W.ParagraphStyleId() { Val = GetStyleID(psStyleName) };
            }

            switch (peJustification)
            {
                case JustificationTypes.Left:
                    loProperties.Justification = new W.Justification() { Val = W.JustificationValues.Left };
                    break;
                case JustificationTypes.Center:
                    loProperties.Justification = new W.Justification() { Val = W.JustificationValues.Center };
                    break;
                case JustificationTypes.Right:
                    loProperties.Justification = new W.Justification() { Val = W.JustificationValues.Right };
                    break;
                case JustificationTypes.Both:
                    loProperties.Justification = new W.Justification() { Val = W.JustificationValues.Both };
                    break;
                case JustificationTypes.Distribute:
                    loProperties.Justification = new W.Justification() { Val = W.JustificationValues.Distribute };
                    break;
            }
        }

        /// <summary>
        /// Gives a list paragraph the list's style and its nesting level (0 for a top-level list);
        /// the numbering itself comes from the style.
        /// </summary>
        public static void AddParagraphListStyle(W.Paragraph poParagraph, string psStyleName, int piLevel)
        {
            W.ParagraphProperties loProperties = GetParagraphProperties(poParagraph);

            if (!string.IsNullOrEmpty(psStyleName))
            {
                loProperties.ParagraphStyleId = new W.ParagraphStyleId() { Val = GetStyleID(psStyleName) };
            }
            loProperties.NumberingProperties = new W.NumberingProperties(new W.NumberingLevelReference() { Val = piLevel });
        }

        /// <summary>
        /// Gives the run a character style; an empty name leaves the run as it is.
        /// </summary>
        public static void AddRunStyle(W.Run poRun, string psStyleName)
        {
            if (string.IsNullOrEmpty(psStyleName))
            {
                return;
            }
            if (poRun.RunProperties == null)
            {
                poRun.RunProperties = new W.RunProperties();
            }
            poRun.RunProperties.RunStyle = new W.RunStyle() { Val = GetStyleID(psStyleName) };
        }

        /// <summary>
        /// Adds an external hyperlink relationship to the document and returns its id.
        /// </summary>
        public static string AddUriPart(Uri poUri)
        {
            return DOCXProcessor.MainDocumentPart.AddHyperlinkRelationship(poUri, true).Id;
        }

        /// <summary>
        /// Copies an image file into the document and returns the relationship id of its part.
        /// </summary>
        public static string AddImagePart(string psFilename)
        {
            ImagePartType leType;

            switch (Path.GetExtension(psFilename).ToLowerInvariant())
            {
                case ".jpg":
                case ".jpeg":
                    leType = ImagePartType.Jpeg;
                    break;
                case ".gif":
                    leType = ImagePartType.Gif;
                    break;
                case ".bmp":
                    leType = ImagePartType.Bmp;
                    break;
                case ".tif":
                case ".tiff":
                    leType = ImagePartType.Tiff;
                    break;
                case ".emf":
                    leType = ImagePartType.Emf;
                    break;
                case ".wmf":
                    leType = ImagePartType.Wmf;
                    break;
                default:
                    leType = ImagePartType.Png;
                    break;
            }

            MainDocumentPart loMainPart = DOCXProcessor.MainDocumentPart;
            ImagePart loImagePart = loMainPart.AddImagePart(leType);
            using (FileStream loStream = new FileStream(psFilename, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                loImagePart.FeedData(loStream);
            }
            return loMainPart.GetIdOfPart(loImagePart);
        }

        /// <summary>
        /// Copies the template to the output path, turns it into a document and adds the content
        /// of each top-level container in order, before the template's last section properties.
        /// </summary>
        public void CreateAsFile(DOM poDOM, string psTemplatePath, string psOutputPath)
        {
            File.Copy(psTemplatePath, psOutputPath, true);

            DOCXProcessor = WordprocessingDocument.Open(psOutputPath, true);
            try
            {
                DOCXProcessor.ChangeDocumentType(WordprocessingDocumentType.Document);
                MainDocumentPart loMainPart = DOCXProcessor.MainDocumentPart;
                W.Body loBody = loMainPart.Document.Body;
                W.SectionProperties loLastSection = loBody.Elements<W.SectionProperties>().LastOrDefault();

                // Page size and margins of the template; A4 with 2.5 cm margins where it names none.
                W.PageSize loPageSize = loLastSection?.GetFirstChild<W.PageSize>();
                W.PageMargin loMargin = loLastSection?.GetFirstChild<W.PageMargin>();
                TemplatePageSize = loPageSize != null ? (W.PageSize)loPageSize.CloneNode(true) : new W.PageSize() { Width = 11906, Height = 16838 };
                TemplateMargin = loMargin != null ? (W.PageMargin)loMargin.CloneNode(true) : new W.PageMargin() { Top = 1417, Right = 1417, Bottom = 1134, Left = 1417 };
                CurrentCalcPageSize = (W.PageSize)TemplatePageSize.CloneNode(true);
                CurrentCalcMargin = (W.PageMargin)TemplateMargin.CloneNode(true);
                CurrentCalcTablePercent = 100;
                CurrectColumnSizePercentDefinitions = new List<double>();

                // Footnotes are appended to the template's footnotes; a template without any gets
                // the two separators Word expects.
                if (loMainPart.FootnotesPart == null)
                {
                    FootnotesPart loFootnotesPart = loMainPart.AddNewPart<FootnotesPart>();
                    loFootnotesPart.Footnotes = new W.Footnotes(
                        new W.Footnote(new W.Paragraph(new W.Run(new W.SeparatorMark()))) { Type = W.FootnoteEndnoteValues.Separator, Id = -1 },
                        new W.Footnote(new W.Paragraph(new W.Run(new W.ContinuationSeparatorMark()))) { Type = W.FootnoteEndnoteValues.ContinuationSeparator, Id = 0 });
                }
                FootnotesOffsetWorkaround = loMainPart.FootnotesPart.Footnotes.Count();

                Element.Init();

                foreach (StyleableElement loContainer in poDOM._StructContainers)
                {
                    foreach (OpenXmlElement loElement in loContainer.GetDOCX(poDOM))
                    {
                        if (loLastSection != null)
                        {
                            loBody.InsertBefore(loElement, loLastSection);
                        }
                        else
                        {
                            loBody.Append(loElement);
                        }
                    }
                }

                loMainPart.FootnotesPart.Footnotes.Save();
                loMainPart.Document.Save();
            }
            finally
            {
                DOCXProcessor.Dispose();
                DOCXProcessor = null;
            }
        }

        /// <summary>
        /// Reads the paragraph, character and table styles of a template.
        /// </summary>
        public static List<BaseDOCXStyleItem> GetStyleSFromDOTX(string psTemplatePath)
        {
            List<BaseDOCXStyleItem> loResult = new List<BaseDOCXStyleItem>();

            using (WordprocessingDocument loTemplate = WordprocessingDocument.Open(psTemplatePath, false))
            {
                StyleDefinitionsPart loStylesPart = loTemplate.MainDocumentPart.StyleDefinitionsPart;
                if (loStylesPart == null || loStylesPart.Styles == null)
                {
                    return loResult;
                }

                foreach (W.Style loStyle in loStylesPart.Styles.Elements<W.Style>())
                {
                    BaseDOCXStyleItem loItem;

                    if (loStyle.Type == null)
                    {
                        continue;
                    }
                    else if (loStyle.Type.Value == W.StyleValues.Paragraph)
                    {
                        ParagraphDOCXStyle loParagraphStyle = new ParagraphDOCXStyle();
                        W.Shading loShading = loStyle.StyleParagraphProperties?.Shading;
                        if (loShading != null)
                        {
                            loParagraphStyle.ShadingProperties = new ShadingDOCXProperties()
                            {
                                Fill = loShading.Fill?.Value,
                                Val = loShading.Val?.InnerText,
                                Color = loShading.Color?.Value,
                                ThemeFill = loShading.ThemeFill?.InnerText,
                                ThemeFillTint = loShading.ThemeFillTint?.Value
                            };
                        }
                        loItem = loParagraphStyle;
                    }
                    else if (loStyle.Type.Value == W.StyleValues.Character)
                    {
                        loItem = new CharacterDOCXStyle();
                    }
                    else if (loStyle.Type.Value == W.StyleValues.Table)
                    {
                        loItem = new TableDOCXStyle();
                    }
                    else
                    {
                        continue;
                    }

                    loItem.Type = loStyle.Type.Value.ToString();
                    loItem.Name = loStyle.StyleName?.Val?.Value;
                    loItem.ID = loStyle.StyleId?.Value;
                    loItem.BasedOnID = loStyle.BasedOn?.Val?.Value;
                    loResult.Add(loItem);
                }
            }

            return loResult;
        }

        /// <summary>
        /// Replaces each placeholder (such as "[Name]") with its value throughout a written
        /// document: body, headers, footers and footnotes. A placeholder that Word split over
        /// several runs is found too; the value takes the place of its first part.
        /// </summary>
        public static void ReplacePlaceholderWithValues(string psDOCXPath, List<Tuple<string, string>> poValues)
        {
            using (WordprocessingDocument loDocument = WordprocessingDocument.Open(psDOCXPath, true))
            {
                MainDocumentPart loMainPart = loDocument.MainDocumentPart;
                List<OpenXmlPartRootElement> loRoots = new List<OpenXmlPartRootElement>() { loMainPart.Document };
                loRoots.AddRange(loMainPart.HeaderParts.Select(p => (OpenXmlPartRootElement)p.Header));
                loRoots.AddRange(loMainPart.FooterParts.Select(p => (OpenXmlPartRootElement)p.Footer));
                if (loMainPart.FootnotesPart != null)
                {
                    loRoots.Add(loMainPart.FootnotesPart.Footnotes);
                }

                foreach (OpenXmlPartRootElement loRoot in loRoots)
                {
                    foreach (W.Paragraph loParagraph in loRoot.Descendants<W.Paragraph>())
                    {
                        List<W.Text> loTexts = loParagraph.Descendants<W.Text>().ToList();
                        foreach (Tuple<string, string> loValue in poValues)
                        {
                            ReplaceInTexts(loTexts, loValue.Item1, loValue.Item2 ?? "");
                        }
                    }
                    loRoot.Save();
                }
            }
        }

        /// <summary>
        /// Replaces every occurrence of psKey in the joined text of one paragraph's text elements.
        /// </summary>
        private static void ReplaceInTexts(List<W.Text> poTexts, string psKey, string psValue)
        {
            if (string.IsNullOrEmpty(psKey))
            {
                return;
            }

            int liSearchFrom = 0;
            while (true)
            {
                string lsJoined = string.Concat(poTexts.Select(t => t.Text));
                int liStart = lsJoined.IndexOf(psKey, liSearchFrom, StringComparison.Ordinal);
                if (liStart < 0)
                {
                    return;
                }

                int liEnd = liStart + psKey.Length;
                int liOffset = 0;
                bool lbValueWritten = false;
                foreach (W.Text loText in poTexts)
                {
                    string lsText = loText.Text;
                    int liTextStart = liOffset;
                    int liTextEnd = liOffset + lsText.Length;
                    liOffset = liTextEnd;

                    if (liTextEnd <= liStart || liTextStart >= liEnd)
                    {
                        continue;
                    }

                    // The part of this text element that lies inside the placeholder.
                    int liCutFrom = Math.Max(liStart, liTextStart) - liTextStart;
                    int liCutTo = Math.Min(liEnd, liTextEnd) - liTextStart;
                    loText.Text = lsText.Substring(0, liCutFrom) + (lbValueWritten ? "" : psValue) + lsText.Substring(liCutTo);
                    loText.Space = SpaceProcessingModeValues.Preserve;
                    lbValueWritten = true;
                }

                liSearchFrom = liStart + psValue.Length;
            }
        }
    }
}
