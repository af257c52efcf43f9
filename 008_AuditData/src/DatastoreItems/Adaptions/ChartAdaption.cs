/*
 * Holds the settings of a chart block inside a document adaption. ChartAdaption pairs a Guid chart
 * reference with a CustomChart. CustomChart carries the template name, width, title, legend, axis,
 * label and miscellaneous-datapoint values. Both classes only store what is set, with no checks
 * and no derived values, so any range rules rest with the code that fills or reads them.
 */
using System;

namespace AuditData.DatastoreItems.Adaptions
{
    public sealed class ChartAdaption : BaseDocumentAdaption
    {
        /// <summary>
        /// Only stores the Guid; nothing in this class resolves it to a chart.
        /// </summary>
        public Guid ChartReference
        {
            get
            {
                return _ChartReference;
            }
            set
            {
                _ChartReference = value;
            }
        }

        /// <summary>
        /// Starts null until a CustomChart is assigned, so readers can meet a ChartAdaption without
        /// chart settings.
        /// </summary>
        public CustomChart CustomChart
        {
            get
            {
                return _CustomChart;
            }
            set
            {
                _CustomChart = value;
            }
        }


        private Guid _ChartReference;
        private CustomChart _CustomChart;
    }

    public sealed class CustomChart
    {
        public string ExcelTemplateName
        {
            get
            {
                return _ExcelTemplateName;
            }
            set
            {
                _ExcelTemplateName = value;
            }
        }

        /// <summary>
        /// An int that defaults to 100. Any value, including 0 or a negative number, is stored
        /// unchanged.
        /// </summary>
        public int WidthPercentage
        {
            get
            {
                return _WidthPercentage;
            }
            set
            {
                _WidthPercentage = value;
            }
        }

        public string Title
        {
            get
            {
                return _Title;
            }
            set
            {
                _Title = value;
            }
        }

        public bool ShowLegend
        {
            get
            {
                return _ShowLegend;
            }
            set
            {
                _ShowLegend = value;
            }
        }

        public bool ValueAxisZeroBased
        {
            get
            {
                return _ValueAxisZeroBased;
            }
            set
            {
                _ValueAxisZeroBased = value;
            }
        }

        public string ExcelValueAxisFormat
        {
            get
            {
                return _ExcelValueAxisFormat;
            }
            set
            {
                _ExcelValueAxisFormat = value;
            }
        }

        public string ExcelDataLabelFormat
        {
            get
            {
                return _ExcelDataLabelFormat;
            }
            set
            {
                _ExcelDataLabelFormat = value;
            }
        }
        public bool ShowDataLabels
        {
            get
            {
                return _ShowDataLabels;
            }
            set
            {
                _ShowDataLabels = value;
            }
        }

        /// <summary>
        /// The defaults 0.1 and "Übrige" come from the field initializers below, and both setters
        /// store values without checks.
        /// </summary>
        public double MiscellaneousDatapointThreshold { get => _MiscellaneousDatapointThreshold; set => _MiscellaneousDatapointThreshold = value; }
        public string MiscellaneousDatapointText { get => _MiscellaneousDatapointText; set => _MiscellaneousDatapointText = value; }

        /// <summary>
        /// These defaults differ from ChartItem's. The template name is empty here rather than
        /// "Column-Chart.xlsx", and ShowLegend starts false here rather than true.
        /// </summary>
        private string _ExcelTemplateName = "";
        private int _WidthPercentage = 100;
        private string _Title = "";
        private bool _ShowLegend;
        private bool _ValueAxisZeroBased;
        /// <summary>
        /// The two format strings start null, unlike the empty-string defaults of the template name
        /// and the title.
        /// </summary>
        private string _ExcelValueAxisFormat;
        private string _ExcelDataLabelFormat;
        private bool _ShowDataLabels;
        private double _MiscellaneousDatapointThreshold = 0.1;
        private string _MiscellaneousDatapointText = "Übrige";
    }
}
