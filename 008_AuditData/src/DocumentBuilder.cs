/*
 * Builds an in-memory document model (DOM) from tree nodes and writes it out as DOCX or HTML. Each
 * Build method picks a chart renderer, creates a new DOM with one base structure container, and
 * lets the node tree fill it through BuildDOM. The DOM and its container are kept in instance
 * fields, so a Build method must run before SaveDocX or SaveHTML, which read the last DOM built.
 * Previews use a DOCX target renderer and a fixed "preview_" file prefix, while the Word build
 * uses a Word renderer and takes the chart data path and prefix from the caller.
 */
using System;
using System.Collections.Generic;
using obmeNex.Renderers;
using lanneTec.Document;
using lanneTec.Document.Containers;
using lanneTec.Document.Blocks;
using lanneTec.Elements;
using lanneTec.Document.Renderers;
using lanneTec.Document.Generators;
using AuditData.TreeNodes.Branches;
using ValbeTo;
using AuditData.TreeNodes;

namespace AuditData
{
    public sealed class DocumentBuilder
    {

        /// <summary>
        /// Style names for each node type, held in a static instance and shared by every builder.
        /// </summary>
        public class DocumentNodeTypeStyleNameMapping
        {
            public string DefaultStyleChapterNode = "dorvitec-paragraph-heading{Level}"; // {Level} ist ein Platzhalter
            public string DefaultStyleParagraphNode = "dorvitec-paragraph-standard";
            public string DefaultStyleChartNode = "dorvitec-paragraph-chart";
            public string DefaultStyleImageNode = "dorvitec-paragraph-picture";
            public string DefaultStyleTableNode = "dorvitec-table-standard";
            public string DefaultStyleTableCellNode = "dorvitec-paragraph-cell";
            public string DefaultStyleListNode = "dorvitec-paragraph-bullet{Level}"; // {Level} ist ein Platzhalter
            public string DefaultStyleTOCNode = "dorvitec-paragraph-toc";
            public string DefaultStyleTOFNode = "dorvitec-paragraph-tof";
            public string DefaultBlockLabelNodes = "dorvitec-paragraph-label";
            public string DefaultStyleCommentProperty = "dorvitec-paragraph-comment";
        }

        /// <summary>
        /// One logger shared by every instance of the class.
        /// </summary>
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Set by each Build method and read by SaveDocX and SaveHTML, so a second build replaces
        /// the DOM an earlier one produced.
        /// </summary>
        private DOM _Dom;
        private StructureContainer _DOMBaseContainer = new StructureContainer();
        public static DocumentNodeTypeStyleNameMapping StyleMapping = new DocumentNodeTypeStyleNameMapping();
        /// <summary>
        /// Each thread keeps its own value, and it starts as false on every thread, so setting it
        /// affects only builds on that same thread.
        /// </summary>
        [ThreadStatic]
        public static bool ColorizeVariablesAndFunctions = false;
       

        /// <summary>
        /// Builds one preview of several nodes, putting a label framed by horizontal lines ahead of
        /// each node's own content.
        /// </summary>
        public void BuildMultiPreviewDOM(
           bool pbIgnoreSwitches,
           bool pbCreateCharts,
           bool pbLastNodeIsChapterLink,
            List<BaseBranchNode> poDocViewNodes, 
          List<BaseNode> poMarkupNodes,
          string psTempPath,
          string psExcelChartSystemTemplatesPath,
          string psExcelChartCustomTemplatesPath)
        {
            // pbCreateCharts chooses the Excel chart renderer, and false chooses the other
            // renderer; the same choice is made in all three Build methods.
            BaseRenderer chartRenderer = null;
            if (pbCreateCharts == true) { chartRenderer = new ExcelRenderer(); }
            else { chartRenderer = new DevCompRenderer(); }

            // PrepareRenderer is inside the try block, so ClearRenderer in the finally block runs
            // even when preparing the renderer or building the DOM throws.
            try
            {
                chartRenderer.PrepareRenderer();

                // The temp path also serves as the chart data path here, and "preview_" is the
                // data prefix.
                _Dom = new DOM(psTempPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath, psTempPath, "preview_", new GnosticeDOCXRenderer(), chartRenderer);
                _DOMBaseContainer = new StructureContainer();
                _Dom.AddStructureContainer(_DOMBaseContainer);


                foreach (BaseBranchNode orChildNode in poDocViewNodes)
                {
                    string lsText = "";
                    // Only labels that name a chapter get this suffix; the "Hauptelement" and
                    // "Absatz" labels never show it.
                    if (orChildNode.IsIfChainActiveForNode() == false)
                    {
                        lsText = " (inaktiv)";
                    }


                    ParagraphBlock label = new ParagraphBlock();

                    // The label describes the node itself when it is a chapter, and otherwise the
                    // chapter found by FindParentTypeNode; this stays null when that search finds
                    // none.
                    ChapterNode loParentChapter = null;
                    if (orChildNode is ChapterNode)
                    {
                        loParentChapter = (ChapterNode)orChildNode;
                    }
                    else
                    {
                        loParentChapter = (ChapterNode)orChildNode.FindParentTypeNode(typeof(ChapterNode));
                    }

                    label.Justification = DOCXGenerator.JustificationTypes.Center;
                    if (loParentChapter != null)
                    {
                        // The list is only indexed inside the loop and only when the flag is set,
                        // so an empty list never reaches Count - 1. Example: if the last node's
                        // chapter returns "3" and "Ergebnisse" and the node is inactive, the label
                        // reads "[KAPITELZUWEISUNG] 3 Ergebnisse (inaktiv)".
                        if ((pbLastNodeIsChapterLink) && (orChildNode.Equals(poDocViewNodes[poDocViewNodes.Count - 1])))
                        {
                            label.AddElement(new TextPart("[KAPITELZUWEISUNG] "
                                + loParentChapter.GetOrdinalNumber("")
                                + " "
                                + loParentChapter.OverloadText() + lsText, GlobalSettings.DocumentBuilder.ColorDocumentChapterSections));
                        }
                        else
                        {
                            label.AddElement(new TextPart(loParentChapter.GetOrdinalNumber("")
                                + " "
                                + loParentChapter.OverloadText() + lsText, GlobalSettings.DocumentBuilder.ColorDocumentChapterSections));
                        }
                    }
                    else
                    {
                        // Without a chapter, a root node is labelled "Hauptelement" and any other
                        // node "Absatz".
                        if (orChildNode is BaseTreeRootNode)
                        {
                            label.AddElement(new TextPart("Hauptelement", GlobalSettings.DocumentBuilder.ColorDocumentChapterSections));
                        }
                        else
                        {
                            label.AddElement(new TextPart("Absatz", GlobalSettings.DocumentBuilder.ColorDocumentChapterSections));
                        }
                    }

                    _DOMBaseContainer.AddBlock(new HorizontalLineBlock(GlobalSettings.DocumentBuilder.ColorDocumentChapterSections));
                    _DOMBaseContainer.AddBlock(label);
                    _DOMBaseContainer.AddBlock(new HorizontalLineBlock(GlobalSettings.DocumentBuilder.ColorDocumentChapterSections));

                    // Only this build passes poMarkupNodes on to the nodes.
                    orChildNode.BuildDOM(pbIgnoreSwitches, _Dom, _DOMBaseContainer, null, false, poMarkupNodes);
                }


                // Adds a closing container holding one paragraph with a single space after all
                // node content; the single-node preview does the same.
                StructureContainer loLastBlockContainer = new StructureContainer();
                ParagraphBlock poLastLockParagraph = new ParagraphBlock();
                loLastBlockContainer.AddBlock(poLastLockParagraph);
                poLastLockParagraph.AddElement(new TextPart(" ", false));
                _DOMBaseContainer.AddContainer(loLastBlockContainer);
            }
            finally
            {
                chartRenderer.ClearRenderer();
            }
        }

        /// <summary>
        /// Builds a preview of a single node with no label or separator lines, using the same
        /// renderer handling as the multi-node preview.
        /// </summary>
        public void BuildPreviewDOM(
            bool pbIgnoreSwitches,
            bool pbCreateCharts,
            BaseBranchNode poDocViewtNode,        
            string psTempPath,
            string psExcelChartSystemTemplatesPath,
            string psExcelChartCustomTemplatesPath)
        {
            BaseRenderer chartRenderer = null;
            if (pbCreateCharts == true) { chartRenderer = new ExcelRenderer(); }
            else { chartRenderer = new DevCompRenderer(); }

            try
            {
                chartRenderer.PrepareRenderer();

                _Dom = new DOM(psTempPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath, psTempPath, "preview_", new GnosticeDOCXRenderer(), chartRenderer);
                _DOMBaseContainer = new StructureContainer();                
                _Dom.AddStructureContainer(_DOMBaseContainer);

                poDocViewtNode.BuildDOM(pbIgnoreSwitches, _Dom, _DOMBaseContainer, null, false);
                
                StructureContainer loLastBlockContainer = new StructureContainer();
                ParagraphBlock poLastLockParagraph = new ParagraphBlock();
                loLastBlockContainer.AddBlock(poLastLockParagraph);
                poLastLockParagraph.AddElement(new TextPart(" ", false));
                _DOMBaseContainer.AddContainer(loLastBlockContainer);
            }
            finally
            {
                chartRenderer.ClearRenderer();
            }
        }




        /// <summary>
        /// Builds the DOM for real Word output, using a Word target renderer and a caller-supplied
        /// callback on the DOM.
        /// </summary>
        public void BuildWordDOM(
            bool pbIgnoreSwitches,
            bool pbCreateCharts,
            BaseBranchNode poDocViewNode,
            string psTempPath,
            string psExcelChartSystemTemplatesPath,
            string psExcelChartCustomTemplatesPath,
            string psExcelChartDataPath,
            string psExcelChartDataPrefix,
            DOM.StartNodeDOM poStartNodeCallback)
        {
            BaseRenderer chartRenderer = null;
            if (pbCreateCharts == true) { chartRenderer = new ExcelRenderer(); }
            else { chartRenderer = new DevCompRenderer(); }

            try
            {
                chartRenderer.PrepareRenderer();

                _Dom = new DOM(psTempPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath, psExcelChartDataPath, psExcelChartDataPrefix, new WordRenderer(), chartRenderer);
                // The callback is set before any node builds, so it is in place for the whole
                // BuildDOM pass.
                _Dom.StartNodeCallback = poStartNodeCallback;
                _DOMBaseContainer = new StructureContainer();
                // Turned on only in this build, so Word output uses the renderer's chapter
                // numbering while previews keep the DOM's default.
                _Dom.TargetRenerer.UseRenderersChapterNumbering = true;
                _Dom.AddStructureContainer(_DOMBaseContainer);


                // Unlike the previews, no closing paragraph is added after the node content.
                poDocViewNode.BuildDOM(pbIgnoreSwitches, _Dom, _DOMBaseContainer, null, false);
            }
            finally
            {
                chartRenderer.ClearRenderer();
            }
        }



        /// <summary>
        /// Writes the last built DOM to a DOCX file based on the template at psTemplatePath.
        /// </summary>
        public void SaveDocX(string psTemplatePath, string psOutputPath)
        {
            (new DOCXGenerator()).CreateAsFile(_Dom, psTemplatePath, psOutputPath);
        }

        /// <summary>
        /// Writes the last built DOM as HTML, using the given template and output path.
        /// </summary>
        public void SaveHTML(string psTemplatePath, string psOutputPath)
        {
           new HTMLGenerator().CreateAsFile(_Dom, psTemplatePath, psOutputPath);
        }

    }

}
