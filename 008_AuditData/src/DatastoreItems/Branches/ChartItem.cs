/*
 * Holds the stored settings of a chart in the item tree: the Excel template, scale and font
 * factors, axis, legend and data-label options. It can also hold an optional
 * BlockIndividualization with login and date fields. ChartNode is its tree node type, created
 * through the inherited InitNewItemNode. Every property is a plain stored value with no validation
 * and no derived result. HasParagraphIndividualization reports only whether a
 * BlockIndividualization is present.
 */
using System;
using NLog;
using ValbeTo;
using AuditData.CustomAttributes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes;

namespace AuditData.DatastoreItems.Branches
{
    [Serializable]
    public sealed class ChartItem : BaseItem
    {
        /// <summary>
        /// One static logger per class, returned through the moLogger override.
        /// </summary>
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        protected override NLog.Logger moLogger
        {
            get
            {
                return _moLogger;
            }
        }

        /// <summary>
        /// ShowLegend starts true and the template name starts as "Column-Chart.xlsx", unlike
        /// CustomChart's false and empty defaults.
        /// </summary>
        private bool _ShowLegend = true;
        /// <summary>
        /// The default threshold 0.1 and the text "Übrige" match the defaults of CustomChart.
        /// </summary>
        private double _MiscellaneousDatapointThreshold = 0.1;
        private string _MiscellaneousDatapointText = "Übrige";
        private string _ExcelTemplateName = "Column-Chart.xlsx";
        /// <summary>
        /// A double that defaults to 100, while CustomChart keeps its WidthPercentage as an int.
        /// </summary>
        private double _OutputWidthPercent = 100;
        /// <summary>
        /// The login starts null and the date starts at DateTime.MinValue. Nothing in this class
        /// sets them when BlockIndividualization changes.
        /// </summary>
        private string _IndividualizationModifyWinLogin;
        private DateTime _IndividualizationModifyDate;
        private BlockIndividualization _BlockIndividualization;
        private bool _ExcelTogglePlotDirection;
        /// <summary>
        /// Every scale factor starts at 1, and the two Excel flags start false.
        /// </summary>
        private double _ExcelChartHeightScale = 1;
        private double _ExcelChartWidthScale = 1;
        private double _ExcelLegendHeightScale = 1;
        private double _ExcelLegendWidthScale = 1;
        private double _ExcelPlotAreaHeightScale = 1;
        private double _ExcelPlotAreaWidthScale = 1;
        private double _ExcelChartTitleFontScale = 1;
        private double _ExcelChartLegendFontScale = 1;
        private double _ExcelAxisValueFontScale = 1;
        private double _ExcelLabelFontScale = 1;
        private double _ExcelAxisCategoryFontScale = 1;
        private bool _ValueAxisZeroBased;
        private bool _ExcelShowDataLabels;
        /// <summary>
        /// Both format strings start null.
        /// </summary>
        private string _ExcelAxisYValueFormat;
        private string _ExcelDataLabelFormat;

        public ChartItem()
        {
        }

        /// <summary>
        /// Returns true exactly when BlockIndividualization is non-null. The object's content is
        /// not inspected, so any assigned instance counts.
        /// </summary>
        public bool HasParagraphIndividualization()
        {
            bool result = false;
            result = false;
            if (this._BlockIndividualization != null)
            {
                return true;
            }
            return result;
        }

        public override Type GetNodeType()
        {
            return typeof(ChartNode);
        }

        /// <summary>
        /// Creates a ChartNode and passes it, with new Guid(), to the inherited InitNewItemNode.
        /// </summary>
        public override BaseNode CreateNewReferenceNode()
        {
            return this.InitNewItemNode(new ChartNode(), new Guid());
        }

        /// <summary>
        /// Gives "%Chart" for a null, empty or whitespace Name, or whenever pbDisplayItemType is
        /// true. For example, Name "Sales" with false yields "Sales".
        /// </summary>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            Logging.TraceEnterMethods();
            string local;
            if (string.IsNullOrWhiteSpace(base.Name) || pbDisplayItemType)
            {
                local = "%Chart";
            }
            else
            {
                local = base.Name;
            }
            Logging.TraceLeaveMethods();
            return local;
        }

        /// <summary>
        /// Plain storage: assigning BlockIndividualization does not update this login or the date
        /// below.
        /// </summary>
        public string IndividualizationModifyWinLogin
        {
            get
            {
                return this._IndividualizationModifyWinLogin;
            }
            set
            {
                this._IndividualizationModifyWinLogin = value;
            }
        }

        public DateTime IndividualizationModifyDate
        {
            get
            {
                return this._IndividualizationModifyDate;
            }
            set
            {
                this._IndividualizationModifyDate = value;
            }
        }

        /// <summary>
        /// Assigning null here makes HasParagraphIndividualization return false again.
        /// </summary>
        public BlockIndividualization BlockIndividualization
        {
            get
            {
                return this._BlockIndividualization;
            }
            set
            {
                this._BlockIndividualization = value;
            }
        }

        /// <summary>
        /// MultiEditEnabledAttribute marks this and most of the display settings below.
        /// ValueAxisZeroBased and the three individualization properties above carry none.
        /// </summary>
        [MultiEditEnabledAttribute()]
        public bool ShowLegend
        {
            get
            {
                return this._ShowLegend;
            }
            set
            {
                this._ShowLegend = value;
            }
        }

        /// <summary>
        /// Any double is accepted; nothing clamps the threshold to a range.
        /// </summary>
        [MultiEditEnabledAttribute()]
        public double MiscellaneousDatapointThreshold
        {
            get
            {
                return this._MiscellaneousDatapointThreshold;
            }
            set
            {
                this._MiscellaneousDatapointThreshold = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public string MiscellaneousDatapointText
        {
            get
            {
                return this._MiscellaneousDatapointText;
            }
            set
            {
                this._MiscellaneousDatapointText = value;
            }
        }

        /// <summary>
        /// Stores only the name text; nothing here checks that such a template exists.
        /// </summary>
        [MultiEditEnabledAttribute()]
        public string ExcelTemplateName
        {
            get
            {
                return this._ExcelTemplateName;
            }
            set
            {
                this._ExcelTemplateName = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public bool ExcelTogglePlotDirection
        {
            get
            {
                return this._ExcelTogglePlotDirection;
            }
            set
            {
                this._ExcelTogglePlotDirection = value;
            }
        }

        /// <summary>
        /// Like the other scale properties, it stores any double unchanged, including 0 and
        /// negative values.
        /// </summary>
        [MultiEditEnabledAttribute()]
        public double ExcelChartHeightScale
        {
            get
            {
                return this._ExcelChartHeightScale;
            }
            set
            {
                this._ExcelChartHeightScale = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public double ExcelChartWidthScale
        {
            get
            {
                return this._ExcelChartWidthScale;
            }
            set
            {
                this._ExcelChartWidthScale = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public double ExcelLegendHeightScale
        {
            get
            {
                return this._ExcelLegendHeightScale;
            }
            set
            {
                this._ExcelLegendHeightScale = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public double ExcelLegendWidthScale
        {
            get
            {
                return this._ExcelLegendWidthScale;
            }
            set
            {
                this._ExcelLegendWidthScale = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public double ExcelPlotAreaHeightScale
        {
            get
            {
                return this._ExcelPlotAreaHeightScale;
            }
            set
            {
                this._ExcelPlotAreaHeightScale = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public double ExcelPlotAreaWidthScale
        {
            get
            {
                return this._ExcelPlotAreaWidthScale;
            }
            set
            {
                this._ExcelPlotAreaWidthScale = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public double ExcelChartTitleFontScale
        {
            get
            {
                return this._ExcelChartTitleFontScale;
            }
            set
            {
                this._ExcelChartTitleFontScale = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public double ExcelChartLegendFontScale
        {
            get
            {
                return this._ExcelChartLegendFontScale;
            }
            set
            {
                this._ExcelChartLegendFontScale = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public double ExcelAxisValueFontScale
        {
            get
            {
                return this._ExcelAxisValueFontScale;
            }
            set
            {
                this._ExcelAxisValueFontScale = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public double ExcelLabelFontScale
        {
            get
            {
                return this._ExcelLabelFontScale;
            }
            set
            {
                this._ExcelLabelFontScale = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public double ExcelAxisCategoryFontScale
        {
            get
            {
                return this._ExcelAxisCategoryFontScale;
            }
            set
            {
                this._ExcelAxisCategoryFontScale = value;
            }
        }

        /// <summary>
        /// Defaults to false. CustomChart has a property with the same name and type.
        /// </summary>
        public bool ValueAxisZeroBased
        {
            get
            {
                return this._ValueAxisZeroBased;
            }
            set
            {
                this._ValueAxisZeroBased = value;
            }
        }

        /// <summary>
        /// Named ExcelShowDataLabels here, while CustomChart names its flag ShowDataLabels.
        /// </summary>
        [MultiEditEnabledAttribute()]
        public bool ExcelShowDataLabels
        {
            get
            {
                return this._ExcelShowDataLabels;
            }
            set
            {
                this._ExcelShowDataLabels = value;
            }
        }

        /// <summary>
        /// CustomChart names its value-axis format string ExcelValueAxisFormat, so the two names
        /// differ.
        /// </summary>
        [MultiEditEnabledAttribute()]
        public string ExcelAxisYValueFormat
        {
            get
            {
                return this._ExcelAxisYValueFormat;
            }
            set
            {
                this._ExcelAxisYValueFormat = value;
            }
        }

        [MultiEditEnabledAttribute()]
        public string ExcelDataLabelFormat
        {
            get
            {
                return this._ExcelDataLabelFormat;
            }
            set
            {
                this._ExcelDataLabelFormat = value;
            }
        }

        /// <summary>
        /// Stores any double; values above 100 or below 0 are not rejected.
        /// </summary>
        [MultiEditEnabledAttribute()]
        public double OutputWidthPercent
        {
            get
            {
                return this._OutputWidthPercent;
            }
            set
            {
                this._OutputWidthPercent = value;
            }
        }
    }
}
