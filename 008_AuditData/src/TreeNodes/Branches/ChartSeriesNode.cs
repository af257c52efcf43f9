/*
 * Node for one chart series. Its child numeric variable and function nodes become the series
 * values when AddChartSeriesToBuilder fills a chart data object, and its overload text becomes the
 * series title. The node writes nothing itself during BuildDOM; a chart node is expected to gather
 * its series through this method instead. Values that are missing or fail to compute still take up
 * a slot as 0, so series stay aligned by position.
 */
using AuditData.Handler;
using AuditData.TreeNodes.Contents;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document.Elements;
using NLog;
using System;
using System.Collections.Generic;

namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// Represents a node of type ChartSeries
    /// </summary>
    [Serializable()]
    public sealed class ChartSeriesNode : BaseBranchNode
    {
        // Logger für den aktuellen Datentyp
        [NonSerialized()]
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        // Konstruktoren
        // -------------
        internal ChartSeriesNode()
            : base()
        { }


        /// <summary>
        /// Intentionally empty; the series only contributes through AddChartSeriesToBuilder.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, lanneTec.Document.DOM poDOM, lanneTec.Document.Containers.StructureContainer poParentStructureContainer, lanneTec.Document.Blocks.Block poBlock, bool pbBuildClassElementsAsTextReferences, System.Collections.Generic.List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {

        }

        // Methoden
        // --------
        // Implementierung für MustOverride von Basiklasse
        public override System.Type GetItemType()
        {
            return typeof(DatastoreItems.Branches.ChartSeriesItem);
        }

        // Implementierung für MustOverride von Basisklasse
        internal override void SetItemReferenceHandler(Guid poItemKey, AuditData.Handler.Datastore poDS, bool bAddNodeReference = true)
        { SetItemReferenceHandler<DatastoreItems.Branches.ChartSeriesItem>(poItemKey, poDS, bAddNodeReference); }

        /// <summary>
        /// When the node is its own real parent, annotations, the listed class element, If and Else
        /// node types and overload text are accepted. Otherwise the real parent decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {


            // Parent ist aktueller Knoten
            BaseNode loBaseNode = GetRealTreeParentNode();
            if (loBaseNode.Equals(this) == true)
            {
                if (poNodeType == typeof(AuditData.TreeNodes.Contents.AnnotationNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.BaseClassVariableNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.BaseClassFunctionNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.StringVariableNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.NumericVariableNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.DateTimeVariableNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.BooleanVariableNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.StringFunctionNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.DateTimeFunctionNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.BooleanFunctionNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.NumericFunctionNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.Branches.PropertyOverloadTextNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.Branches.IfNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.Branches.ElseNode)) { return true; }
                
                return false;
            }

            // Operation an Parentknoten delegieren
            return loBaseNode.AppendAllowed(poNodeType);
        }

        /// <summary>
        /// Counts only direct children that are numeric variables or numeric functions; nested
        /// elements are not counted here, although AddChartSeriesToBuilder collects them
        /// recursively.
        /// </summary>
        internal int CountDataPointValues()
        {
            int ln = 0;

            ln = 0;
            foreach (BaseNode loNode in Nodes)
            {
                if (loNode is TreeNodes.ClassElements.NumericVariableNode || loNode is TreeNodes.ClassElements.NumericFunctionNode)
                { ln++; }
            }

            return ln;
        }

        

        /// <summary>
        /// Builds one Series from all class element nodes below this node and adds it to the
        /// chart's DataSeries, so the value order follows the order in which those nodes are
        /// collected.
        /// </summary>
        internal void AddChartSeriesToBuilder(obmeNex.Charts.BaseChartData poChart)
        {
            obmeNex.Charts.BaseChartData.Series loSeries = new obmeNex.Charts.BaseChartData.Series();

            // The series title is taken from the overload text.
            loSeries.Text = OverloadText();

            List<TreeNodes.ClassElements.BaseClassElementNode> loElements;
            loElements = this.GetAllChildNodesByTypeRecursivly<TreeNodes.ClassElements.BaseClassElementNode>();

            

            if (loElements != null)
            {
                foreach (BaseNode loNode in loElements)
                {
                    // Elements that have a PropertyOverloadTextNode as an ancestor belong to the
                    // title text and contribute no value.
                    if(loNode.FindParentTypeNode(typeof(PropertyOverloadTextNode)) == null)
                    {
                        if (loNode is TreeNodes.ClassElements.NumericVariableNode)
                        {
                            TreeNodes.ClassElements.NumericVariableNode loNumVNode = (TreeNodes.ClassElements.NumericVariableNode)loNode;

                            // A variable without an assignment still adds 0, so every numeric
                            // element fills one slot.
                            if(loNumVNode.Item.Assignment != null)
                            { loSeries.Values.Add(System.Convert.ToDecimal(loNumVNode.Item.Assignment.Value)); }
                            else
                            { loSeries.Values.Add(0.0M); }
                            
                        }
                        else if (loNode is TreeNodes.ClassElements.NumericFunctionNode)
                        {
                            TreeNodes.ClassElements.NumericFunctionNode loNumVFNode = (TreeNodes.ClassElements.NumericFunctionNode)loNode;

                            // A function is evaluated only when all its parameter variables are
                            // complete and it can be called in the latest assembly; otherwise it
                            // yields 0.
                            if (loNumVFNode.Item.IsParamVariablesCompleted() && loNumVFNode.Item.IsCallableInLatestAssembly)
                            {
                                try
                                {
                                    // Wert ist vorhanden
                                    loSeries.Values.Add(System.Convert.ToDecimal(loNumVFNode.Item.GetMethodResult().Value));
                                }
                                catch (Exception ex)
                                {
                                    // A failing call contributes 0 so positions stay aligned with
                                    // the other series.
                                    string message = ex.Message;
                                    // The exception message is captured but not used further.
                                    loSeries.Values.Add(0.0M);
                                }
                            }
                            else
                            {
                                // Wert ist nicht vorhanden
                                loSeries.Values.Add(0.0M);
                            }
                        }
                    }
                }
                // The series is added even when no element gave a value, in which case it holds an
                // empty value list.
                poChart.DataSeries.Add(loSeries);
            }
        }


        /// <summary>
        /// Gibt eine typsichere Referenz auf die Item-Haupteigenschaft des Baumnode.
        /// </summary>
        public DatastoreItems.Branches.ChartSeriesItem Item
        { get { return (DatastoreItems.Branches.ChartSeriesItem)base.Item; } }

        /// <summary>
        /// Hands the class-wide logger to the base class.
        /// </summary>
        protected override Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
