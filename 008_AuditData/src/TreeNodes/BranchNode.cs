#region Using Directives

using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using NLog;
using obmeNex;

using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document.Elements;
using lanneTec.Document.DOCXStyles;

using AuditData.Handler;

using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Adaptions;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.Contents;

using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;


#endregion

namespace AuditData.TreeNodes {
	namespace Branches {

		/// <summary>
		/// BranchNodes are nodes containing other nodes - they have depth... e.g. a Table
		/// has children - which are TableRows - which have children - which are cells and so on...
		/// </summary>

		#region TocNode

		[Serializable]
		public sealed class TocNode : BaseBranchNode {

			/// <summary>
			/// Static loggers are shared by all instances and are excluded from binary
			/// serialization, so a deserialized node keeps using the class logger.
			/// </summary>
			[NonSerialized]
			private static new Logger _moLogger = LogManager.GetCurrentClassLogger();

			/// <summary>
			/// Constructor in case of a programmatically new TOC
			/// </summary>
			internal TocNode() {
				;
			}

			// Returns the native referenced node type which is the derived type
			public override Type GetItemType() {
				return (typeof(TocItem));
			}

			// Delegate to set the appropriate item handler
			internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true) {
				SetItemReferenceHandler<TocItem>(poItemKey, poDS, bAddNodeReference);
			}


			/// <summary>
			/// Is it allowed to append a node of the given type?
			/// </summary>
			/// <param name="poNodeType"></param>
			/// <returns></returns>
			public override bool AppendAllowed(Type poNodeType) {
			// The real tree parent is compared with this node to decide whether the node is the
			// tree root; only then is the local whitelist used, otherwise the decision is
			// delegated upward.
			BaseNode loTreeParentNode = this.GetRealTreeParentNode();

				if(loTreeParentNode.Equals(this))
					// NODE IS TREE ROOT, THE ONLY ALLOWED CHILD NODE TYPS ARE ANNOTATION
				{

					// As tree root a table of contents accepts only annotations.
					if (poNodeType == typeof(AnnotationNode))
					{
						return true;
					}
					else
					{
						return false;
					}
				}
				else
					// NODE IS NOT TREE ROOT, ASK PARENT IF APPEND IS ALLOWED
				{
					return loTreeParentNode.AppendAllowed(poNodeType);
				}
			}

			/// <summary>
			/// This method will create the DOM for the TocNode: a table of contents block in the
			/// parent container
			/// </summary>
			public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null) {
				if(poDOM.StartNodeCallback != null) {
					poDOM.StartNodeCallback(this);
				}

				if(IsHiddenInDocument()) {
					return;
				}

				poParentStructureContainer.AddBlock(new TOCBlock(GetStyleAttributes(GetStyleName())));
			}

			public TocItem Item
			{
				get
				{
					return (TocItem)base.Item;
				}
			}

			protected override Logger moLogger {
				get {
					return _moLogger;
				}
			}
		}


		#endregion TocNode


		#region SectionNode

		[Serializable]
		public sealed class SectionNode : BaseBranchNode {

			[NonSerialized]
			private static new Logger _moLogger = LogManager.GetCurrentClassLogger();

			/// <summary>
			/// Constructor in case of a programmatically new Root node
			/// </summary>
			internal SectionNode() {
				;
			}

			/// <summary>
			/// This method will return the native referenced node type which is the derived type
			/// </summary>
			/// <returns></returns>
			public override Type GetItemType() {
				// The native item type is ParagraphItem, while the Item property casts base.Item
				// to SectionItem; both types must stay compatible for the cast to succeed.
				return (typeof(ParagraphItem));
			}


			// Delegate to set the appropriate item handler
			internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true) {
				SetItemReferenceHandler<ParagraphItem>(poItemKey, poDS, bAddNodeReference);
			}


			/// <summary>
			/// This method will create the DOM for the SectionNode: a section block with the page
			/// orientation of the item in the parent container
			/// </summary>
			public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null) {
				if(poDOM.StartNodeCallback != null) {
					poDOM.StartNodeCallback(this);
				}

				if(IsHiddenInDocument()) {
					return;
				}

				SectionBlock loSectionBlock = new SectionBlock(GetStyleAttributes(GetStyleName()));
				loSectionBlock.SectionType = this.Item.PageOrientation;
				poParentStructureContainer.AddBlock(loSectionBlock);
			}


			/// <summary>
			/// Is it allowed to append a node of the given type?
			/// </summary>
			/// <param name="poNodeType"></param>
			/// <returns></returns>
			public override bool AppendAllowed(Type poNodeType) {
			BaseNode loTreeParentNode = this.GetRealTreeParentNode();

				// As tree root a section accepts no child of any type; a section that is not root
				// answers with the parent's rules instead.
				if(loTreeParentNode.Equals(this))
					// NODE IS TREE ROOT, NO CHILD NODES ARE ALLOWED
				{
					return false;
				}
				else
					// NODE IS NOT TREE ROOT, ASK PARENT IF APPEND IS ALLOWED
				{
					return loTreeParentNode.AppendAllowed(poNodeType);
				}
			}

			public SectionItem Item
			{
				get
				{
					return (SectionItem)base.Item;
				}
			}

			protected override Logger moLogger {
				get {
					return _moLogger;
				}
			}
		}


		#endregion SectionNode


		#region ChartNode

		[Serializable]
		public sealed class ChartNode : BaseBranchNode {

			private string _ParagraphIndividualizationModifyWinLogin;
			private DateTime _ParagraphIndividualizationModifyDate;

			[NonSerialized]
			private static new Logger _moLogger = LogManager.GetCurrentClassLogger();

			/// <summary>
			/// Constructor in case of a programmatically new chart
			/// </summary>
			internal ChartNode() {
				;
			}


			/// <summary>
			/// Get file name for Excel chart
			/// </summary>
			/// <returns></returns>
			public string GetXLSChartFilename() {
			// The key string gets an .xlsx extension; characters invalid in file names are
			// replaced by underscores so the result can be used directly as a file name.
			string lsRetVal = this.Key.ToString() + ".xlsx";

				return(String.Join("_",lsRetVal.Split(Path.GetInvalidFileNameChars())));
			}


			/// <summary>
			/// This method will create a new chart image using the active chart renderer.
			/// </summary>
			/// <param name="poDOM"></param>
			/// <param name="poCustomChart"></param>
			/// <returns></returns>
			public string CreateChartImage(DOM poDOM, CustomChart poCustomChart) {
			string lsRetVal = null;

				lsRetVal = "";

				try {
				string lsChartID = "";

					// If we have a custom defined chart add an additional numbering to
					// the file
					if(poCustomChart!=null) {
						// The custom chart counter on the DOM is read, then incremented, so each
						// custom chart built from the same node gets its own file name, e.g. C(0),
						// C(1), C(2).
						lsChartID ="C("+poDOM.ChartCustomCreateCounter.ToString()+")";
						poDOM.ChartCustomCreateCounter++;
					}

					// Create the chart with the active renderer
					if(poDOM.ChartRenderer is obmeNex.Renderers.ExcelRenderer) {
						// In the Excel branch the chart ID follows the key, while the other
						// branches put it before the key; code that locates these image files must
						// match the order used here.
						lsRetVal = poDOM.TempDirectory+@"\DOM_XLS"+this.Key.ToString()+lsChartID+".bmp";

					string lsXLSTemplateName;
						
						// Chart Custom
						if(poCustomChart!=null) {
							lsXLSTemplateName = poCustomChart.ExcelTemplateName;
						}
						else {
							lsXLSTemplateName = this.Item.ExcelTemplateName;
						}

					// Determine template file
					string lsXLSTemplateFile = "";

						// Use custom if exists...
						if (File.Exists(poDOM.ExcelChartCustomTemplateDir + @"\" + lsXLSTemplateName)) {
							lsXLSTemplateFile = poDOM.ExcelChartCustomTemplateDir + @"\" + lsXLSTemplateName;
						}
						else if(File.Exists(poDOM.ExcelChartSystemTemplateDir + @"\" + lsXLSTemplateName)) {
							lsXLSTemplateFile = poDOM.ExcelChartSystemTemplateDir + @"\" + lsXLSTemplateName;
						}
						else {
							lsXLSTemplateFile = poDOM.ExcelChartSystemTemplateDir + @"\" + @"Column-Chart.xlsx";
						}

					// The data file name combines the prefix, the optional custom chart ID and the
					// sanitized key file name, so custom and plain renderings of one node write
					// different data files.
					string lsXLSDataName = poDOM.ExcelChartDataPrefix + lsChartID + GetXLSChartFilename();
					string lsXLSDataFile = poDOM.ExcelChartDataDir + @"\" + lsXLSDataName;

						CreateChartExcel((obmeNex.Renderers.ExcelRenderer)poDOM.ChartRenderer, lsXLSTemplateFile, lsXLSDataFile, lsRetVal, poCustomChart);
					}
					else if(poDOM.ChartRenderer is obmeNex.Renderers.DevCompRenderer) {
						lsRetVal = poDOM.TempDirectory+@"\DOM_DEV"+lsChartID+this.Key.ToString()+".bmp";

						CreateChartInternal((obmeNex.Renderers.DevCompRenderer)poDOM.ChartRenderer, lsRetVal, poCustomChart);
					}
					else if(poDOM.ChartRenderer is obmeNex.Renderers.NullRenderer) {
						// Workaround - a file name is required even if no chart is rendered
						lsRetVal = poDOM.TempDirectory+@"\DOM_DEV"+lsChartID+this.Key.ToString()+".bmp";
					}
					else {
						throw new Exception("Unbekannter Renderer für Diagramme!");
					}
				}
				catch(Exception) {
					throw;
				}

				return(lsRetVal);
			}


			/// <summary>
			/// This method will create the DOM for the ChartNode
			/// </summary>
			/// <param name="poDOM"></param>
			/// <param name="poParentStructureContainer"></param>
			/// <param name="poBlock"></param>
			/// <param name="pbBuildClassElementsAsTextReferences"></param>
			/// <param name="poMarkupNodes"></param>
			public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null) {
				BuildDOMCustom(null, pbIgnoreSwitches, poDOM, poParentStructureContainer, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes, poADNodeStopType);
			}


			/// <summary>
			/// This method will create the DOM for the ChartNode offering a Custom Chart to use
			/// </summary>
			/// <param name="poCustomChart"></param>
			/// <param name="pbIgnoreSwitches"></param>
			/// <param name="poDOM"></param>
			/// <param name="poParentStructureContainer"></param>
			/// <param name="poBlock"></param>
			/// <param name="pbBuildClassElementsAsTextReferences"></param>
			/// <param name="poMarkupNodes"></param>
			public void BuildDOMCustom(CustomChart poCustomChart, bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null) {
				if(poDOM.StartNodeCallback != null) {
					poDOM.StartNodeCallback(this);
				}
				
			// The image is rendered before any DOM element is built, so a rendering failure aborts
			// the node before anything is added to the document.
			string lsChartImageFile = CreateChartImage(poDOM, poCustomChart);

			string lsTitle;
			
				lsTitle = "Diagramm: ";

				if(poCustomChart != null) {
					lsTitle += poCustomChart.Title;
				}
				else {
					lsTitle += this.OverloadText();
				}

			// The title always starts with "Diagramm: "; a custom chart supplies the rest,
			// otherwise the node's overload text does.
			lanneTec.Elements.Image loImage = new lanneTec.Elements.Image(lsChartImageFile, lsTitle);

				if(poCustomChart != null) {
					loImage.WidthPercent = poCustomChart.WidthPercentage;
				}
				else {
					loImage.WidthPercent = this.Item.OutputWidthPercent;
				}


				// Individualization text positioned Before or Replace is emitted ahead of the
				// chart image.
				if(this.Item.BlockIndividualization != null && (this.Item.BlockIndividualization.TextPosition == BlockIndividualization.IndividualTextPositions.Before | this.Item.BlockIndividualization.TextPosition == BlockIndividualization.IndividualTextPositions.Replace)) {
					BuildIndivdualizationDOM(this.Item.BlockIndividualization, pbBuildClassElementsAsTextReferences, poDOM, poParentStructureContainer);
				}

			bool lbIgnoreControlNodes = false;
			// With Replace or Remove the image and all child nodes are skipped; only the
			// individualization text, if any, stands in for the chart.
			if (this.Item.BlockIndividualization != null && (this.Item.BlockIndividualization.TextPosition == BlockIndividualization.IndividualTextPositions.Replace | this.Item.BlockIndividualization.TextPosition == BlockIndividualization.IndividualTextPositions.Remove)) {
				lbIgnoreControlNodes = true;
			}

			if (!lbIgnoreControlNodes) {
			IEnumerator<BaseNode> loChildNodeEnum = this.Nodes.GetEnumerator();
			BaseNode loChildNode;

				((ParagraphBlock)poBlock).AddElement(loImage);

				// Build DOM for our child nodes...
				while(loChildNodeEnum.MoveNext()) {
					loChildNode = loChildNodeEnum.Current;

					// Child nodes that are neither branch nor content nodes are passed over
					// without output.
					if(loChildNode is BaseBranchNode) {
						((BaseBranchNode)loChildNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
					}
					else if(loChildNode is BaseContentNode) {
						((BaseContentNode)loChildNode).BuildDOM(poDOM, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
					}
				}
			}


				// Text positioned After is emitted last, whether or not the image was suppressed.
				if(this.Item.BlockIndividualization != null && this.Item.BlockIndividualization.TextPosition == BlockIndividualization.IndividualTextPositions.After) {
					BuildIndivdualizationDOM(this.Item.BlockIndividualization, pbBuildClassElementsAsTextReferences, poDOM, poParentStructureContainer);
				}
			}


			// Returns the native referenced node type which is the derived type
			public override Type GetItemType() {
				return (typeof(ChartItem));
			}

			// Delegate to set the appropriate item handler
			internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true) {
				SetItemReferenceHandler<ChartItem>(poItemKey, poDS, bAddNodeReference);
			}


			/// <summary>
			/// Is it allowed to append a node of the given type?
			/// </summary>
			/// <param name="poNodeType"></param>
			/// <returns></returns>
			public override bool AppendAllowed(Type poNodeType) {
			BaseNode loTreeParentNode = this.GetRealTreeParentNode();

				if(loTreeParentNode.Equals(this))
					// NODE IS TREE ROOT, ONLY THE LISTED CHILD NODE TYPES ARE ALLOWED
				{

					// As tree root a chart accepts only series, data points, overload text,
					// conditionals, annotations and block labels.
					if (
						poNodeType == typeof(AnnotationNode) ||
						poNodeType == typeof(PropertyOverloadTextNode) ||
						poNodeType == typeof(ChartSeriesNode)||
						poNodeType == typeof(ChartDatapointNode)||
						poNodeType == typeof(IfNode) ||
						poNodeType == typeof(ElseNode) ||
						poNodeType == typeof(BlockLabelNode)
					)
					{
						return true;
					}
					else
					{
						return false;
					}
				}
				else
					// NODE IS NOT TREE ROOT, ASK PARENT IF APPEND IS ALLOWED
				{
					return loTreeParentNode.AppendAllowed(poNodeType);
				}
			}



			/// <summary>
			/// This method will set the BaseChartData to the given chart.
			/// </summary>
			/// <param name="poChart"></param>
			/// <param name="poCustomChart"></param>
			private void SetBaseChartData(obmeNex.Charts.BaseChartData poChart, CustomChart poCustomChart) {
				// Chart Title
				if(poCustomChart != null) {
					// An empty or blank custom title falls back to the node's overload text, so
					// the chart always carries a title; a null custom title falls back as well.
					if(poCustomChart.Title != null && !String.IsNullOrEmpty(poCustomChart.Title.Trim())) {
						poChart.Title = poCustomChart.Title;
					}
					else {
						poChart.Title = this.OverloadText();
					}
				}
				else {
					poChart.Title = this.OverloadText();
				}

				// Child datapoints...
				List<ChartDatapointNode> loDatapoints = GetChildNodesByType<ChartDatapointNode>();

				if(loDatapoints != null) {
					foreach(ChartDatapointNode loDatapoint in loDatapoints) {
					string lsText = loDatapoint.OverloadText().Trim();

						if(!String.IsNullOrEmpty(lsText)) {
							poChart.DatapointsXAchis.Add(lsText);
						}
						else {
							poChart.DatapointsXAchis.Add("Data " + poChart.DatapointsXAchis.Count.ToString());
						}
					}	
				}

				// Child series...
				List<ChartSeriesNode> loSeries = GetAllChildNodesByTypeRecursivly<ChartSeriesNode>(true, false, false, null);
					
				if(loSeries != null) {
					foreach(ChartSeriesNode loSeriesNode in loSeries) {
						int liCount = loSeriesNode.CountDataPointValues();
							
						// The x-axis list is padded to the longest series; with 2 labels and a
						// series of 4 values, "Data 2" and "Data 3" are added before that series
						// is passed to the builder.
						while(poChart.DatapointsXAchis.Count < liCount) {
							poChart.DatapointsXAchis.Add("Data " + poChart.DatapointsXAchis.Count.ToString());								
						}
							
						loSeriesNode.AddChartSeriesToBuilder(poChart);
					}
				}

				// Item values are the defaults; a custom chart then overrides the threshold every
				// time, but overrides the text only when it is non-blank.
				poChart.ShowLegend = this.Item.ShowLegend;
				poChart.MiscellaneousDatapointText = this.Item.MiscellaneousDatapointText;
				poChart.MiscellaneousDatapointThreshold = this.Item.MiscellaneousDatapointThreshold;

				if(poCustomChart != null) {
					poChart.MiscellaneousDatapointThreshold = poCustomChart.MiscellaneousDatapointThreshold;
					if(poCustomChart.MiscellaneousDatapointText != null) {
						if(!String.IsNullOrEmpty(poCustomChart.MiscellaneousDatapointText.Trim())) {
							poChart.MiscellaneousDatapointText = poCustomChart.MiscellaneousDatapointText;
						}
					}
				}
			}


			public void CreateChartExcel(obmeNex.Renderers.ExcelRenderer poExcelRenderer, string psXLSTemplateFile, string psXLSDataFile, string psImageFilename, CustomChart poCustomChart) {
				// Set base chart
				obmeNex.Charts.ExcelChartData loChart = new obmeNex.Charts.ExcelChartData(psXLSTemplateFile, psXLSDataFile);
				SetBaseChartData(loChart, poCustomChart);

				// Item settings are applied first so that a custom chart overrides only the flags
				// and the non-blank formats it sets.
				loChart.ValueYAchisFormat = this.Item.ExcelAxisYValueFormat;
				loChart.DataLabelFormat = this.Item.ExcelDataLabelFormat;

				loChart.TogglePlotDirection = this.Item.ExcelTogglePlotDirection;
				loChart.LegendHeightScale = this.Item.ExcelLegendHeightScale;
				loChart.LegendWidthScale = this.Item.ExcelLegendWidthScale;
				loChart.ChartHeightScale = this.Item.ExcelChartHeightScale;
				loChart.ChartWidthScale = this.Item.ExcelChartWidthScale;
				loChart.PlotAreaHeightScale = this.Item.ExcelPlotAreaHeightScale;
				loChart.PlotAreaWidthScale = this.Item.ExcelPlotAreaWidthScale;
				loChart.ChartTitleFontScale = this.Item.ExcelChartTitleFontScale;
				loChart.ChartLegendFontScale = this.Item.ExcelChartLegendFontScale;
				loChart.AxisValueFontScale = this.Item.ExcelAxisValueFontScale;
				loChart.AxisCategoryFontScale = this.Item.ExcelAxisCategoryFontScale;
				loChart.LabelFontScale = this.Item.ExcelLabelFontScale;
				loChart.ValueAxisZeroBased = this.Item.ValueAxisZeroBased;
				loChart.ShowLegend = this.Item.ShowLegend;
				loChart.ShowDataLabels = this.Item.ExcelShowDataLabels;

				if(poCustomChart != null) {
					loChart.ValueAxisZeroBased = poCustomChart.ValueAxisZeroBased;
					loChart.ShowLegend = poCustomChart.ShowLegend;
					loChart.ShowDataLabels = poCustomChart.ShowDataLabels;

					if(poCustomChart.ExcelValueAxisFormat != null) {
						if(!String.IsNullOrEmpty(poCustomChart.ExcelValueAxisFormat.Trim())) {
							loChart.ValueYAchisFormat = poCustomChart.ExcelValueAxisFormat;
						}
					}
					if(poCustomChart.ExcelDataLabelFormat != null) {
						if(!String.IsNullOrEmpty(poCustomChart.ExcelDataLabelFormat.Trim())) {
							loChart.DataLabelFormat = poCustomChart.ExcelDataLabelFormat;
						}
					}
				}

				// The renderer writes the image to psImageFilename, the same path CreateChartImage
				// returns to the DOM.
				poExcelRenderer.CreateImage(loChart, psImageFilename, OverloadText());
			}

			public void CreateChartInternal(obmeNex.Renderers.DevCompRenderer poDCRenderer, string psImageFilename, CustomChart poCustomChart) {
				// Set base chart
				obmeNex.Charts.DevCompChartData loChart = new obmeNex.Charts.DevCompChartData();
				SetBaseChartData(loChart, poCustomChart);

				// Create Chart
				poDCRenderer.CreateImage(loChart, psImageFilename, OverloadText());

				// clear DataTables for this report
				loChart.DatapointsXAchis.Clear();
				loChart.DataSeries.Clear();
			}


			/// <summary>
			/// Get the ChartItem instance associated with this ChartNode instance
			/// </summary>
			public ChartItem Item
			{
				get
				{
					return (ChartItem)base.Item;
				}
			}


			protected override Logger moLogger {
				get {
					return _moLogger;
				}
			}

			public string ParagraphIndividualizationModifyWinLogin
			{
				get
				{
					return _ParagraphIndividualizationModifyWinLogin;
				}

				set
				{
					_ParagraphIndividualizationModifyWinLogin = value;
				}
			}

			public DateTime ParagraphIndividualizationModifyDateTime
			{
				get
				{
					return _ParagraphIndividualizationModifyDate;
				}

				set
				{
					_ParagraphIndividualizationModifyDate = value;
				}
			}
		}


		#endregion ChartNode


		#region TableCellNode

		[Serializable]
		public sealed class TableCellNode : BaseBranchNode {
			private object _Value;

			private static Logger _moLogger = LogManager.GetCurrentClassLogger();

			/// <summary>
			/// Constructor in case of a programmatically new Root node
			/// </summary>
			internal TableCellNode() {
				;
			}
		

			/// <summary>
			/// The first DocumentStyleOverloadNode found by the recursive search is taken as the
			/// active one; later ones are ignored.
			/// </summary>
			private DocumentStyleOverloadNode FindActiveDocumentStyleOverloadNode() {
			List<DocumentStyleOverloadNode> loRetVal = this.GetAllChildNodesByTypeRecursivly<DocumentStyleOverloadNode>(true, false, false, null);
					
				if(loRetVal != null && loRetVal.Count > 0) {
					return loRetVal[0];
				}
				else {
					return null;
				}
			}


			// Returns the native referenced node type which is the derived type
			public override Type GetItemType() {
				return (typeof(TableCellItem));
			}

			// Delegate to set the appropriate item handler
			internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true) {
				SetItemReferenceHandler<TableCellItem>(poItemKey, poDS, bAddNodeReference);
			}


			/// <summary>
			/// Is it allowed to append a node of the given type?
			/// </summary>
			/// <param name="poNodeType"></param>
			/// <returns></returns>
			public override bool AppendAllowed(Type poNodeType) {
			BaseNode loTreeParentNode = this.GetRealTreeParentNode();

				// As tree root a cell accepts inline content, variables, functions, charts,
				// images, footnotes and style overloads, but no page breaks, unlike a paragraph.
				if(loTreeParentNode.Equals(this))
				// NODE IS TREE ROOT, ONLY THE LISTED CHILD NODE TYPES ARE ALLOWED
				{
					if (poNodeType == typeof(AnnotationNode) ||
						poNodeType == typeof(BaseClassVariableNode) ||
						poNodeType == typeof(BaseClassFunctionNode) ||
						poNodeType == typeof(StringVariableNode) ||
						poNodeType == typeof(NumericVariableNode) ||
						poNodeType == typeof(DateTimeVariableNode) ||
						poNodeType == typeof(BooleanVariableNode) ||
						poNodeType == typeof(StringFunctionNode) ||
						poNodeType == typeof(DateTimeFunctionNode) ||
						poNodeType == typeof(BooleanFunctionNode) ||
						poNodeType == typeof(NumericFunctionNode) ||
						poNodeType == typeof(IfNode) ||
						poNodeType == typeof(ElseNode) ||
						poNodeType == typeof(TabulatorNode) ||
						poNodeType == typeof(TextNode) ||
						poNodeType == typeof(LinebreakNode) ||
						poNodeType == typeof(ChartNode) ||
						poNodeType == typeof(ImageNode) ||
						poNodeType == typeof(DocumentStyleOverloadNode) ||
						poNodeType == typeof(FootnoteNode)
					)
					{
						return true;
					}
					else
					{
						return false;
					}
				}
				else
					// NODE IS NOT TREE ROOT, ASK PARENT IF APPEND IS ALLOWED
				{
					return loTreeParentNode.AppendAllowed(poNodeType);
				}
			}

			/// <summary>
			/// This method will create the DOM for the TableCellNode: a cell in the given row with one
			/// paragraph holding the content of the child nodes
			/// </summary>
			public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null) {
				if(poDOM.StartNodeCallback != null) {
					poDOM.StartNodeCallback(this);
				}

				if(!(poBlock is TableRowBlock)) {
					throw new Exception("Eine Zelle muss in eine Tabellenzeile eingefügt werden!");
				}

				string lsStyleName = GetStyleName();
				lanneTec.Document.Generators.DOCXGenerator.JustificationTypes leJustification = GetTextJustification();

				// A style overload below the cell replaces the style and the justification of the cell
				DocumentStyleOverloadNode loStyleOverload = FindActiveDocumentStyleOverloadNode();
				if(loStyleOverload != null) {
					if(!String.IsNullOrWhiteSpace(loStyleOverload.Item.StyleName)) {
						lsStyleName = loStyleOverload.Item.StyleName;
					}
					leJustification = loStyleOverload.Item.Justification;
				}

				TableCellBlock loCellBlock = new TableCellBlock();
				loCellBlock.MergeLeft = this.Item.MergeLeft;
				loCellBlock.MergeUp = this.Item.MergeUp;
				loCellBlock.ColSpan = this.Item.Colspan;
				loCellBlock.RowSpan = this.Item.Rowspan;
				loCellBlock.Justification = leJustification;
				loCellBlock.VerticalAlignment = this.Item.VerticalAlignment;
				((TableRowBlock)poBlock).AddCell(loCellBlock);

				ParagraphBlock loParagraph = new ParagraphBlock(GetStyleAttributes(lsStyleName));
				loParagraph.AutoSpacing = this.Item.AutomaticSpacing;
				loParagraph.Justification = leJustification;
				loCellBlock.AddParagraph(loParagraph);

				// A hidden cell keeps its place in the row, but stays empty
				if(!IsHiddenInDocument()) {
					BuildChildNodesDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, loParagraph, pbBuildClassElementsAsTextReferences, poMarkupNodes);
				}
			}


			/// <summary>
			/// Liefert den gesamten Text der Zelle; dabei werden alle untergeordneten Knoten verschmolzen.
			/// </summary>
			public string GetFullCellText(string psTempPath, string psExcelChartSystemTemplatesPath, string psExcelChartCustomTemplatesPath, bool pbIgnoreSwitches) {
				return GetFullText(psTempPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath, pbIgnoreSwitches, false, new TableRowBlock());
			}

			public TableCellItem Item
			{
				get
				{
					return (TableCellItem)base.Item;
				}
			}

			protected override Logger moLogger {
				get {
					return _moLogger;
				}
			}

			/// <summary>
			/// This hides the base Value with a separate field, so a read through a BaseBranchNode
			/// reference does not see this value.
			/// </summary>
			public new object Value
			{
				get
				{
					return _Value;
				}
				set
				{
					_Value = value;
				}
			}

		}
		#endregion TableCellNode


		#region TableNode

		[Serializable]
		public sealed class TableNode : BaseBranchNode {

			private string _ParagraphIndividualizationModifyWinLogin;
			private DateTime _ParagraphIndividualizationModifyDate;
			
			private static new Logger _moLogger = LogManager.GetCurrentClassLogger();

			/// <summary>
			/// Constructor in case of a programmatically new Root node
			/// </summary>
			internal TableNode() {
				;
			}

			// Returns the native referenced node type which is the derived type
			public override Type GetItemType() {
				return (typeof(TableItem));
			}

			// Delegate to set the appropriate item handler
			internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true) {
				SetItemReferenceHandler<TableItem>(poItemKey, poDS, bAddNodeReference);
			}


			/// <summary>
			/// Is it allowed to append a node of the given type?
			/// </summary>
			/// <param name="poNodeType"></param>
			/// <returns></returns>
			public override bool AppendAllowed(Type poNodeType) {
			BaseNode loTreeParentNode = this.GetRealTreeParentNode();

				if(loTreeParentNode.Equals(this))
				// NODE IS TREE ROOT, ONLY THE LISTED CHILD NODE TYPES ARE ALLOWED
				{
					// As tree root a table accepts only rows, columns, conditionals, annotations
					// and block labels; cell content has to go inside those children.
					if (
						poNodeType == typeof(AnnotationNode) ||
						poNodeType == typeof(TableRowNode) ||
						poNodeType == typeof(TableColumnNode) ||
						poNodeType == typeof(IfNode) ||
						poNodeType == typeof(ElseNode) ||
						poNodeType == typeof(BlockLabelNode)
					)
					{
						return true;
					}
					else
					{
						return false;
					}
				}
				else
					// NODE IS NOT TREE ROOT, ASK PARENT IF APPEND IS ALLOWED
				{
					return loTreeParentNode.AppendAllowed(poNodeType);
				}
			}



			protected override Logger moLogger {
				get {
					return _moLogger;
				}
			}


			/// <summary>
			/// This method will create the DOM for the TableNode: a table block in the parent
			/// container, with the individualization text before, after or in place of it
			/// </summary>
			public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null) {
				if(poDOM.StartNodeCallback != null) {
					poDOM.StartNodeCallback(this);
				}

				if(IsHiddenInDocument()) {
					return;
				}

				BuildIndividualizedBlockDOM(this.Item.BlockIndividualization, pbBuildClassElementsAsTextReferences, poDOM, poParentStructureContainer, () => {
				TableBlock loTableBlock = new TableBlock(GetStyleAttributes(GetStyleName()));
				List<TableColumnNode> loColumns = GetChildNodesByType<TableColumnNode>();

					loTableBlock.TableTotalWidthPercent = this.Item.TableWidthTotalPercent;

					// Column widths are relative: each column gets its share of the table width in
					// percent. A table without columns divides its width evenly among the cells of
					// its first row.
					if(loColumns != null) {
					double ldTotalWidth = loColumns.Sum(loColumn => loColumn.Item.ColWidth);

						foreach(TableColumnNode loColumn in loColumns) {
							loTableBlock.ColumnSizePercentDefinitions.Add(ldTotalWidth > 0 ? loColumn.Item.ColWidth * 100d / ldTotalWidth : 100d / loColumns.Count);
						}
					}
					else {
					List<TableRowNode> loRows = GetAllChildNodesByTypeRecursivly<TableRowNode>();
					List<TableCellNode> loCells = loRows != null ? loRows[0].GetChildNodesByType<TableCellNode>() : null;

						if(loCells != null) {
							foreach(TableCellNode loCell in loCells) {
								loTableBlock.ColumnSizePercentDefinitions.Add(100d / loCells.Count);
							}
						}
					}

					poParentStructureContainer.AddBlock(loTableBlock);

					// Rows, switches and labels are built into the table block
					BuildChildNodesDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, loTableBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
				});
			}


			/// <summary>
			/// Get the TableItem instance associated with this TableNode instance
			/// </summary>
			public TableItem Item
			{
				get
				{
					return (TableItem)base.Item;
				}
			}

			public string ParagraphIndividualizationModifyWinLogin
			{
				get
				{
					return _ParagraphIndividualizationModifyWinLogin;
				}

				set
				{
					_ParagraphIndividualizationModifyWinLogin = value;
				}
			}

			public DateTime ParagraphIndividualizationModifyDateTime
			{
				get
				{
					return _ParagraphIndividualizationModifyDate;
				}

				set
				{
					_ParagraphIndividualizationModifyDate = value;
				}
			}

		}


		#endregion TableNode


		#region ParagraphNode

		[Serializable]
		public sealed class ParagraphNode : BaseBranchNode {

			private string _ParagraphIndividualizationModifyWinLogin;
			private DateTime _ParagraphIndividualizationModifyDate;

			[NonSerialized]
			private static new Logger _moLogger = LogManager.GetCurrentClassLogger();

			/// <summary>
			/// Constructor in case of a programmatically new Root node
			/// </summary>
			internal ParagraphNode() {
				;
			}


			private DocumentStyleOverloadNode FindActiveDocumentStyleOverloadNode() {
			List<DocumentStyleOverloadNode> loRetVal = this.GetAllChildNodesByTypeRecursivly<DocumentStyleOverloadNode>(true, false, false, null);
					
				if(loRetVal != null && loRetVal.Count > 0) {
					return loRetVal[0];
				}
				else {
					return null;
				}
			}



			// Returns the native referenced node type which is the derived type
			public override Type GetItemType() {
				return (typeof(ParagraphItem));
			}

			// Delegate to set the appropriate item handler
			internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true) {
				SetItemReferenceHandler<ParagraphItem>(poItemKey, poDS, bAddNodeReference);
			}


			/// <summary>
			/// Is it allowed to append a node of the given type?
			/// </summary>
			/// <param name="poNodeType"></param>
			/// <returns></returns>
			public override bool AppendAllowed(Type poNodeType) {
			BaseNode loTreeParentNode = this.GetRealTreeParentNode();

				if(loTreeParentNode.Equals(this))
				// NODE IS TREE ROOT, ONLY THE LISTED CHILD NODE TYPES ARE ALLOWED
				{
					// As tree root a paragraph accepts the same inline types as a table cell plus
					// page breaks.
					if (
						poNodeType == typeof(AnnotationNode) ||
						poNodeType == typeof(BaseClassVariableNode) ||
						poNodeType == typeof(BaseClassFunctionNode) ||
						poNodeType == typeof(StringVariableNode) ||
						poNodeType == typeof(NumericVariableNode) ||
						poNodeType == typeof(DateTimeVariableNode) ||
						poNodeType == typeof(BooleanVariableNode) ||
						poNodeType == typeof(StringFunctionNode) ||
						poNodeType == typeof(DateTimeFunctionNode) ||
						poNodeType == typeof(BooleanFunctionNode) ||
						poNodeType == typeof(NumericFunctionNode) ||
						poNodeType == typeof(IfNode) ||
						poNodeType == typeof(ElseNode) ||
						poNodeType == typeof(TabulatorNode) ||
						poNodeType == typeof(TextNode) ||
						poNodeType == typeof(FootnoteNode) ||
						poNodeType == typeof(LinebreakNode) ||
						poNodeType == typeof(ChartNode) ||
						poNodeType == typeof(ImageNode) ||
						poNodeType == typeof(PagebreakNode) ||
						poNodeType == typeof(DocumentStyleOverloadNode)
					)
					{
						return true;
					}
					else
					{
						return false;
					}
				}
				else
					// NODE IS NOT TREE ROOT, ASK PARENT IF APPEND IS ALLOWED
				{
					return loTreeParentNode.AppendAllowed(poNodeType);
				}
			}

			/// <summary>
			/// This method will create the DOM for the ParagraphNode: a paragraph block in the parent
			/// container holding the content of the child nodes, with the individualization text
			/// before, after or in place of it
			/// </summary>
			public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null) {
				if(poDOM.StartNodeCallback != null) {
					poDOM.StartNodeCallback(this);
				}

				if(IsHiddenInDocument()) {
					return;
				}

				BuildIndividualizedBlockDOM(this.Item.BlockIndividualization, pbBuildClassElementsAsTextReferences, poDOM, poParentStructureContainer, () => {
				string lsStyleName = GetStyleName();
				lanneTec.Document.Generators.DOCXGenerator.JustificationTypes leJustification = GetTextJustification();

					// A style overload below the paragraph replaces its style and justification
					DocumentStyleOverloadNode loStyleOverload = FindActiveDocumentStyleOverloadNode();
					if(loStyleOverload != null) {
						if(!String.IsNullOrWhiteSpace(loStyleOverload.Item.StyleName)) {
							lsStyleName = loStyleOverload.Item.StyleName;
						}
						leJustification = loStyleOverload.Item.Justification;
					}

				ParagraphBlock loParagraph = new ParagraphBlock(GetStyleAttributes(lsStyleName));

					loParagraph.AutoSpacing = this.Item.AutomaticSpacing;
					loParagraph.Justification = leJustification;
					poParentStructureContainer.AddBlock(loParagraph);

					BuildChildNodesDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, loParagraph, pbBuildClassElementsAsTextReferences, poMarkupNodes);
				});
			}


			/// <summary>
			/// Liefert den gesamten Text des Absatzes; dabei werden alle untergeordneten Knoten verschmolzen.
			/// </summary>
			public string GetFullParagraphText(string psTempPath, string psExcelChartSystemTemplatesPath, string psExcelChartCustomTemplatesPath, bool pbIgnoreSwitches, bool pbBuildClassElementsAsTextReferences) {
				return GetFullText(psTempPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath, pbIgnoreSwitches, pbBuildClassElementsAsTextReferences, null);
			}

			public ParagraphItem Item
			{
				get
				{
					return (ParagraphItem)base.Item;
				}
			}

			protected override Logger moLogger {
				get {
					return _moLogger;
				}
			}

			public string ParagraphIndividualizationModifyWinLogin
			{
				get
				{
					return _ParagraphIndividualizationModifyWinLogin;
				}

				set
				{
					_ParagraphIndividualizationModifyWinLogin = value;
				}
			}

			public DateTime ParagraphIndividualizationModifyDateTime
			{
				get
				{
					return _ParagraphIndividualizationModifyDate;
				}

				set
				{
					_ParagraphIndividualizationModifyDate = value;
				}
			}
		}
		#endregion ParagraphNode
	}
}
