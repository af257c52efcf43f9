/*
 * Holds a document's top-level structure containers together with the directories, renderers and
 * counters used during export. Containers are appended in call order, and that order is the order
 * in which the HTML renderer gathers table-of-contents and figure entries. The constructor stores
 * every setting as given, and the properties only read and write their backing fields.
 */
#region "Using namespace"

using System;
using System.Collections.Generic;

using lanneTec.Document.Containers;
using lanneTec.Document.Renderers;

using obmeNex.Renderers;
#endregion

namespace lanneTec.Document
{
    /// <summary>
    /// Document containing structure
    /// </summary>
    public class DOM
    {
        /// <summary>
        /// Callback delegate which is called whenever a new node is visited in the
        /// document tree
        /// </summary>
        /// <param name="poNode">Node</param>
        public delegate void StartNodeDOM(object poNode);
        /// <summary>
        /// Stays null until a caller assigns it.
        /// </summary>
        public StartNodeDOM StartNodeCallback;

        /// <summary>
        /// ThreadStatic gives each thread its own list. It has no initializer, so the list starts
        /// null on every thread until that thread assigns it.
        /// </summary>
        [ThreadStatic]
        public static List<DOCXStyles.BaseDOCXStyleItem> WordStyleInfos;

        /// <summary>
        /// The constructor resets this counter to 0; PictureCustomCreateCounter keeps the default
        /// of 0.
        /// </summary>
        public int ChartCustomCreateCounter;    // Used for creating unique chart templates
        public int PictureCustomCreateCounter;  // Used for creating unique template images

        /// <summary>
        /// Internal so renderers in this assembly can walk it; it is read in insertion order.
        /// </summary>
        internal List<StructureContainer> _StructContainers = new List<StructureContainer>();

        #region "Classes to handle Excel Charting" 

        // Handles generation of the actual chart
        private Renderer _TargetRenderer;
        public Renderer TargetRenerer 
        { 
            get
            { return this._TargetRenderer; }
            set 
            { this._TargetRenderer = value; }
        }

        private BaseRenderer _ChartRenderer;
        public BaseRenderer ChartRenderer 
        { 
            get
            { return _ChartRenderer; }
            set 
            { this._ChartRenderer = value; }
        }

        

        #endregion

        #region "Property get/set"

        private string _TempDir;
        public string TempDirectory
        { 
           get
              { return _TempDir; }
           set
           { _TempDir = value; }
        }

        /// <summary>
        /// The backing field is nullable, so this getter returns null when the constructor received
        /// null.
        /// </summary>
        private string? _ExcelChartCustomTemplateDir;
        public string ExcelChartCustomTemplateDir
        {
            get
            { return _ExcelChartCustomTemplateDir; }
            set
                { this._ExcelChartCustomTemplateDir = value; }
        }

        private string? _ExcelChartSystemTemplateDir;
        public string ExcelChartSystemTemplateDir
        { 
            get
            { return _ExcelChartSystemTemplateDir; }
            set
                { this._ExcelChartSystemTemplateDir = value; }
        }

        private string? _ExcelChartDataDir;
        public string ExcelChartDataDir
        { 
            get
            { return _ExcelChartDataDir; }
            set 
                { _ExcelChartDataDir = value; }
        }

        private string? _ExcelChartDataPrefix;
        public string ExcelChartDataPrefix
        {
            get { return _ExcelChartDataPrefix; }
            set { _ExcelChartDataPrefix = value; }
        }

        #endregion

        /// <summary>
        /// The arguments are stored without checks, so null paths pass straight through to the
        /// properties.
        /// </summary>
        public DOM(string psTempDir, string? psExcelChartSystemTemplateDir, string? psExcelChartCustomTemplateDir, string? psExcelChartDataDir, string? psExcelChartDataPrefix, Renderer poTargetRender, obmeNex.Renderers.BaseRenderer poChartRenderer) 
        {
            this._TempDir = psTempDir;
            this._TargetRenderer = poTargetRender;
            this._ChartRenderer = poChartRenderer;

            this._ExcelChartSystemTemplateDir = psExcelChartSystemTemplateDir;
            this._ExcelChartCustomTemplateDir = psExcelChartCustomTemplateDir;
            this._ExcelChartDataDir = psExcelChartDataDir;
            this._ExcelChartDataPrefix = psExcelChartDataPrefix;
            

            this.ChartCustomCreateCounter = 0;
        }

        public void AddStructureContainer(StructureContainer poIContainer)
        {
            _StructContainers.Add(poIContainer);
        }
        /// <summary>
        /// Appends in array order without filtering duplicates. A container added twice contributes
        /// its entries twice.
        /// </summary>
        public void AddStructureContainer(StructureContainer[] poIContainers)
        {
            foreach (StructureContainer oContainer in poIContainers)
            {
                _StructContainers.Add(oContainer);
            }
        }

    }
}
